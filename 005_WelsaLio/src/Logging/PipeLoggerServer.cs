/*
 * Receives log records from another process over a named pipe and passes them to a local ILogger.
 * The constructor opens the server end under a random name, exposed as PipeName for the client.
 * Start launches a single background reader that waits for one connection and then reads messages
 * until cancellation, disconnection or an error. Dispose and DisposeAsync close the pipe and then
 * wait for the reader to finish.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using WelsaLio.Extensions;
using WelsaLio.Streams;
using WelsaLio.Threading;
using Microsoft.Extensions.Logging;

namespace WelsaLio.Logging
{
    ///<summary>서브 프로세스로 부터 메세징을 받을 수 있는 로깅 서버입니다.</summary>
    public sealed class PipeLoggerServer : IAsyncDisposable, IDisposable
    {
        private readonly string m_pipeName;
        private readonly MessagePipeStream<NamedPipeServerStream> m_pipeStream;
        private readonly ILogger m_logger;
        private readonly CancellationToken m_token;
        /// <summary>
        /// Lazy with ExecutionAndPublication starts the reader at most once, even if Start and
        /// Dispose run at the same time.
        /// </summary>
        private readonly Lazy<Microsoft.VisualStudio.Threading.JoinableTask> m_task;

        ///<summary>PipeLoggerServer의 인스턴스를 초기화합니다.</summary>
        ///<param name="logger">로그 메세지를 받아올 로거 입니다.</param>
        ///<param name="token">작업을 취소할 토큰입니다.</param>
        public PipeLoggerServer(ILogger logger, CancellationToken token)
        {
            m_logger = logger;
            m_pipeName = Path.GetRandomFileName();
            m_pipeStream = MessagePipeStream.CreateServer(m_pipeName, 1, true);
            m_token = token;
            m_task = new Lazy<Microsoft.VisualStudio.Threading.JoinableTask>(StartStreamReader, LazyThreadSafetyMode.ExecutionAndPublication);
        }

        private void HandleStreamMessage(in PipeMessage message)
        {
            ReadOnlySpan<byte> messageSpan = message.Memory.Span;
            // A message needs the level byte plus at least one byte of text, so empty or
            // level-only messages are dropped. For bytes [2, 0x68, 0x69], the level is 2
            // (Information) and the remaining two bytes are decoded with message.Encoding.
            if (messageSpan.Length > 1) // 로그 레벨 1바이트 - 메시지
            {
                LogLevel logLevel = (LogLevel)messageSpan[0];
                messageSpan = messageSpan.Slice(1);
                string text = message.Encoding.GetString(messageSpan);
                m_logger.Log(logLevel, text);
            }
        }

        private async Task BeginAsyncStreamReader()
        {
            try
            {
                m_logger.Info($"리다이렉션된 로그 버퍼 연결 대기 중 (server)");
                await m_pipeStream.BaseStream.WaitForConnectionAsync(m_token).ConfigureAwait(false);
                m_logger.Info($"리다이렉션된 로그 버퍼와 연결되었습니다. (server)");
                // Any exception ends this loop, including a cancellation from m_token. The catch
                // below logs it, so the task completes without faulting.
                while (!m_token.IsCancellationRequested && m_pipeStream.BaseStream.IsConnected)
                {
                    using PipeMessage message = await m_pipeStream.ReadAsync(m_token).ConfigureAwait(false);
                    HandleStreamMessage(in message);
                }
            }
            catch (Exception e)
            {
                m_logger.Error($"파이프에서 문제가 발생했습니다", e);
            }
        }

        private Microsoft.VisualStudio.Threading.JoinableTask StartStreamReader()
        {
            return ThreadHelper.TaskFactory.RunAsync(BeginAsyncStreamReader);
        }

        /// <summary>스트림 리더를 시작합니다.</summary>
        public void Start()
        {
            _ = m_task.Value;
        }

        /// <summary>스트림 리더를 정지합니다.</summary>
        /// <exception cref="ObjectDisposedException"><see cref="PipeLoggerServer"/>가 <see cref="Dispose"/> 되었습니다.</exception>
        public void Stop() => Dispose();

        /// <summary>
        /// 파이프 서버의 이름입니다.
        /// </summary>
        /// <see cref="NamedPipeServerStream.NamedPipeServerStream(string)"/>
        /// <see cref="NamedPipeClientStream.NamedPipeClientStream(string)"/> 
        public string PipeName => m_pipeName;

        /// <inheritdoc />
        public void Dispose()
        {
            m_pipeStream.DisposeAndForget();
            // Reading Value starts the reader if Start was never called; Join then blocks until
            // BeginAsyncStreamReader returns.
            m_task.Value.Join(); // 동기식으로 완료
        }

        /// <inheritdoc />
        public async ValueTask DisposeAsync()
        {
            m_pipeStream.DisposeAndForget();
            await m_task.Value;
        }
    }
}
