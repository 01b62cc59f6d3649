/*
 * Queues log messages and appends them to per-date files, alongside a few small helpers.
 * FileLogger filters by level, prefixes string scopes, and enqueues a LogEntry into a shared
 * FileLogBuffer. FileLogWriters opens one appending UTF-8 writer per date key and disposes them
 * together. PipeMessageAsyncResult drives one asynchronous pipe read or write and signals its wait
 * handle and callback when done. DictionaryPoolPolicy decides which dictionaries a pool keeps;
 * ValueTimer, Cursor and NameCountPair stand alone.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.ObjectPool;

using WelsaLio;
using WelsaLio.Extensions;
using WelsaLio.Logging;
using WelsaLio.Pooling;
using WelsaLio.Streams;
/// <summary>
/// Initialize must run before GetWriter or Dispose, because the dictionary is null until then. It
/// is rented from DictionaryPool and returned there on Dispose, and copies of this struct share
/// that one dictionary.
/// </summary>
struct FileLogWriters:System.IDisposable{Dictionary<DateTime,StreamWriter>writers;FileLoggerConfiguration configuration;internal void Initialize(FileLoggerConfiguration config){configuration=config;writers=DictionaryPool<DateTime,StreamWriter>.Get();}
/// <summary>
/// Each distinct DateTime key gets one cached writer. The name is the date formatted with
/// FileNameDateFormat when that is non-blank, else FixedFileName, plus FileExtension. With
/// AppendYearDir, a date in year Y lands in baseDir/Y. A buffer size of -1 picks the writer's
/// default, and leaveOpen false makes disposing the writer close the file.
/// </summary>
internal readonly StreamWriter GetWriter(DateTime date,string baseDir){StreamWriter writer=null;if(!writers.TryGetValue(date,out writer)){var directory=configuration.AppendYearDir?Path.Combine(baseDir,date.Year.ToString()):baseDir;var fileName=(!string.IsNullOrWhiteSpace(configuration.FileNameDateFormat)?date.ToString(configuration.FileNameDateFormat):configuration.FixedFileName)+configuration.FileExtension;var filePath=Path.Combine(directory,fileName);Directory.CreateDirectory(Path.GetDirectoryName(filePath));var stream=new FileStream(filePath,FileMode.Append,FileAccess.Write,configuration.FileShare);writer=new StreamWriter(stream,Encoding.UTF8,-1,false);writers[date]=writer;}return writer;}
public void Dispose(){foreach(var pair in writers)pair.Value.DisposeAndForget();DictionaryPool<DateTime,StreamWriter>.Return(writers);}}
sealed class FileLogger:ILogger{readonly FileLogBuffer buffer;readonly IExternalScopeProvider scopeProvider;readonly string category;readonly FileLoggerConfiguration configuration;
public FileLogger(string name,FileLoggerConfiguration config,FileLogBuffer logBuffer,IExternalScopeProvider externalScopeProvider){category=name;configuration=config;buffer=logBuffer;scopeProvider=externalScopeProvider;}
public IDisposable BeginScope<TState>(TState state){return scopeProvider.Push(state);}
public bool IsEnabled(LogLevel logLevel){return logLevel>=configuration.LogLevel;}
/// <summary>
/// Entries are dropped silently when the level is disabled or BaseDir is null or empty. Only string
/// scopes are used, each wrapped in brackets and separated by spaces; for scopes "A" and "B" and
/// message "m", the entry holds "[A] [B] m". The static lambda takes the builder as state, and
/// finally returns it to the pool even if Enqueue throws.
/// </summary>
public void Log<TState>(LogLevel logLevel,EventId eventId,TState state,Exception exception,Func<TState,System.Exception,string>formatter){if(!IsEnabled(logLevel))return;var baseDir=configuration.BaseDir;if(string.IsNullOrEmpty(baseDir))return;var message=LogFormatting.WithException(state,exception,formatter);var builder=Pools.StringBuilderPool.Get();try{scopeProvider.ForEachScope(static(scope,scopeBuilder)=>{if(scope!=null){if(scope is string text){if(scopeBuilder.Length>0)scopeBuilder.Append(' ');scopeBuilder.Append('[').Append(text).Append(']');}}},builder);if(builder.Length>0){builder.Append(' ').Append(message);message=builder.ToString();}buffer.Enqueue(new LogEntry(logLevel,message,category));}finally{Pools.StringBuilderPool.Return(builder);}}}
sealed class DictionaryPoolPolicy<TKey,TValue>:PooledObjectPolicy<Dictionary<TKey,TValue>>{int initialCapacity=16;int maximumRetainedCapacity=1000;
public DictionaryPoolPolicy(){}
public int GetInitialCapacity(){return initialCapacity;}
public void SetInitialCapacity(int value){initialCapacity=value;}
public int GetMaximumRetainedCapacity(){return maximumRetainedCapacity;}
public void SetMaximumRetainedCapacity(int value){maximumRetainedCapacity=value;}
public override Dictionary<TKey,TValue>Create(){return new(GetInitialCapacity());}
/// <summary>
/// The check is on Count, not capacity: with the default limit of 1000, a dictionary holding 1001
/// entries is discarded, and smaller ones are cleared for reuse.
/// </summary>
public override bool Return(Dictionary<TKey,TValue>dictionary){if(dictionary.Count>GetMaximumRetainedCapacity())return false;dictionary.Clear();return true;}}
sealed class ValueTimer<TValue>{
    TValue value;readonly Stopwatch stopwatch=new();
public ValueTimer(){}
/// <summary>
/// Restarting with each new value makes GetElapsed measure time since the last set.
/// </summary>
public void SetAndRestart(in TValue newValue){value=newValue;stopwatch.Restart();}
public TimeSpan GetElapsed(){return stopwatch.Elapsed;}}
sealed class PipeMessageAsyncResult:IAsyncResult{readonly MemoryStream buffer;readonly PipeStream pipe;PipeMessage message;readonly bool isWrite;readonly AsyncCallback userCallback;readonly AsyncCallback ioCallback;Exception exception;readonly ManualResetEventSlim completedEvent=new(false);readonly object asyncState;
public PipeMessageAsyncResult(PipeMessage pipeMessage,PipeStream pipeStream,AsyncCallback callback,object state){isWrite=true;message=pipeMessage;buffer=null;pipe=pipeStream;userCallback=callback;ioCallback=OnWriteCompleted;asyncState=state;}
public PipeMessageAsyncResult(PipeStream pipeStream,AsyncCallback callback,object state){pipe=pipeStream;buffer=new(1024);userCallback=callback;ioCallback=OnReadCompleted;asyncState=state;}
/// <summary>
/// A full buffer grows to 1.5 times its length, rounded up (1024, then 1536, then 2304), and the
/// read fills the free tail. Errors are rethrown on the first call and recorded then completed from
/// callbacks.
/// </summary>
void BeginReadCore(bool completeOnError){try{if(buffer.Position==buffer.Length)buffer.SetLength((long)System.Math.Ceiling(buffer.Length*1.5f));var count=(int)(buffer.Length-buffer.Position);pipe.BeginRead(buffer.GetBuffer(),(int)buffer.Position,count,ioCallback,null);}catch(Exception error) when(completeOnError){exception=error;Complete();}}
void BeginWriteCore(bool completeOnError){try{var segment=message.Buffer;pipe.BeginWrite(segment.Array,segment.Offset,segment.Count,ioCallback,null);}catch(Exception error) when(completeOnError){exception=error;Complete();}}
/// <summary>
/// Reading continues until IsMessageComplete. The length is then trimmed to the bytes received and
/// the position rewound, so callers read the message from the start.
/// </summary>
void OnReadCompleted(IAsyncResult result){var completed=false;try{var bytesRead=pipe.EndRead(result);buffer.Position+=bytesRead;if(pipe.IsMessageComplete){buffer.SetLength(buffer.Position);buffer.Position=0;completed=true;}else{BeginReadCore(true);}}catch(Exception error){exception=error;completed=true;}if(completed){Complete();}}
void OnWriteCompleted(IAsyncResult result){try{pipe.EndWrite(result);}catch(Exception error){exception=error;}Complete();}
internal void ReleaseMessage(){message.NoBoxDisposeAndForget();}
/// <summary>
/// The event is set before the callback runs, so the callback already sees IsCompleted as true.
/// </summary>
void Complete(){completedEvent.Set();userCallback?.Invoke(this);}
/// <summary>
/// Length is set to the full capacity so the first read has room.
/// </summary>
internal void StartRead(){buffer.SetLength(buffer.Capacity);BeginReadCore(false);}
internal void StartWrite(){BeginWriteCore(false);}
internal MemoryStream GetBuffer(){return buffer;}
internal Exception GetException(){return exception;}
public object AsyncState=>asyncState;
public WaitHandle AsyncWaitHandle=>completedEvent.WaitHandle;public bool CompletedSynchronously=>false;
public bool IsCompleted=>completedEvent.IsSet;
public bool IsWriteOperation(){return isWrite;}}
readonly struct LogEntry{readonly DateTime timestamp;readonly LogLevel level;readonly string message;readonly string category;
/// <summary>
/// The timestamp is taken when the entry is created, before it is queued, not when it is written.
/// </summary>
internal LogEntry(LogLevel logLevel,string text,string categoryName){level=logLevel;message=text;category=categoryName;timestamp=CachedCurrentTime.Now;}
internal DateTime GetTimestamp(){return timestamp;}
internal LogLevel GetLevel(){return level;}
internal string GetMessage(){return message;}
internal string GetCategory(){return category;}}
abstract class Cursor{public abstract bool Advance();public abstract void Rewind();public abstract void Close();public abstract void SeekTo(uint position);}
readonly struct NameCountPair{
    readonly string name;readonly int count;
public NameCountPair(string pairName,int pairCount){name=pairName;this.count=pairCount;}
public string GetName(){return name;}
public int GetCount(){return count;}}
