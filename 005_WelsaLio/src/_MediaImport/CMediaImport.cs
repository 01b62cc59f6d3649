/*
 * Converts or copies a media file by running an external converter process, and reports errors and
 * progress through two events. A caller sets the executable folder, error texts and copy options,
 * then calls _Convert. With an empty command the source is copied directly. Otherwise placeholders
 * in the arguments are filled in, the process writes to a uniquely named temporary file beside the
 * target, and that file is copied over the target only if it is non-empty. A nested runner starts
 * the process, waits for it to exit and forwards each non-empty output line to ParseOutputLine,
 * which stores the total duration from one kind of line and turns later position lines into a
 * percentage. _LengthFromFFMPEG runs the executable on its own and reads its error stream to
 * extract a duration in milliseconds.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using WelsaLio._Error;
using WelsaLio._File;
using WelsaLio._Misc;
using WelsaLio._Time;

namespace WelsaLio._MediaImport;

/// <summary>
///     Conversion de multimédia
/// </summary>
public class CMediaImport : IDisposable
{
    #region "Variables"

    /// <summary>
    /// Set once by Dispose so that a second call does not release the runner again.
    /// </summary>
    private bool _disposed;

    /// <summary>
    /// Error texts indexed by the integer value of EnumDescriptionError; sized in the constructor
    /// to the largest enum value plus one so every member has a slot.
    /// </summary>
    private string[] _errorDescriptions;

    /// <summary>
    /// Per-conversion data shared between ConvertCore and ParseOutputLine; it lives in a field
    /// because the output lines arrive through a callback, not as return values.
    /// </summary>
    private struct ConversionState
    {
        public string TempFile;

        // Mémorisation du traitement pour le % d'avancement
        public long DurationMs;
    }

    /// <summary>
    /// A single instance, so two conversions running at once on the same object would overwrite
    /// each other's temporary file and duration.
    /// </summary>
    private ConversionState _state;

    /// <summary>
    /// Reached only through GetRunner and SetRunner, which lock on this instance.
    /// </summary>
    private ProcessRunner _runner;

    /// <summary>
    ///     Evenement d'erreur
    /// </summary>
    /// <param name="Description">Description de l'erreur</param>
    public delegate void _evErrorEventHandler(string Description);

    /// <summary>
    /// Invocation list behind the _evError event, updated without locks by the add and remove
    /// accessors below.
    /// </summary>
    private _evErrorEventHandler _evErrorHandler;

    /// <summary>
    ///     Evement pour le pourcentage réalisé en fonction d'une durée d'exécution
    /// </summary>
    /// <param name="Value">Pourcentage</param>
    public delegate void _evPercEventHandler(float Value);

    /// <summary>
    /// Invocation list behind _evPerc; it is invoked from ParseOutputLine, so handlers run on
    /// whatever thread delivers the process output, not on the caller's thread.
    /// </summary>
    private _evPercEventHandler _evPercHandler;

    /// <summary>
    ///     Durée en millisecondes pendant la lecture des flux du tuyaux de l'exécutable (_FFMPEG_Path)
    /// </summary>
    private long _sleepMs;

    /// <summary>
    /// Empty only until the constructor replaces it with the application's folder; an empty value
    /// would make Path.Combine yield the bare executable name.
    /// </summary>
    private string _ffmpegPath = string.Empty;
    /// <summary>
    /// Default dialogs for the plain-copy path only; the copy of a converted temporary file uses
    /// its own fixed options.
    /// </summary>
    private UIOption _copyFileUIOption = UIOption.AllDialogs;
    private UICancelOption _copyFileUICancelOption = UICancelOption.DoNothing;
    #endregion

    #region "Class"

    /// <summary>
    /// The error array and the default texts are set inside a try whose exceptions are discarded,
    /// so a failure there leaves _errorDescriptions null and a later _DescriptionError or error
    /// report would then fail on it.
    /// </summary>
    public CMediaImport()
    {
        // The runner field is cleared first and a working runner is only installed after the
        // settings block, whatever that block does.
        SetRunner(null);
        try
        {
            // The executable is looked for in the folder of the running application until a caller
            // sets _FFMPEG_Path.
            _FFMPEG_Path = modFile._GetFolder(Application.ExecutablePath);
            // For the three members here, with values 0 to 2, the maximum is 2 and the array gets
            // 3 slots.
            _errorDescriptions = new string[modMiscellaneous._Enum_GetMax(typeof(EnumDescriptionError)) + 1];
            _DescriptionError(EnumDescriptionError.FileNotConverted, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903473));
            _DescriptionError(EnumDescriptionError.FileNotCopied, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903512));
            _DescriptionError(EnumDescriptionError.UndefinedError, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903494));
        }
        catch (Exception)
        {
        }

        // The runner is built with its default, so it reads the process's standard error rather
        // than standard output.
        SetRunner(new ProcessRunner());
        // Every line the process writes is routed to ParseOutputLine, which is how duration and
        // progress reach _evPerc.
        GetRunner().AddLineReceived(ParseOutputLine);
    }

    public void Dispose()
    {
        // Ne changez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(true);
        // No finalizer is declared here, so this call only matters for a derived type that adds
        // one.
        GC.SuppressFinalize(this);
    }

    // IDisposable

    private void Dispose(bool disposing)
    {
        // Guards against double disposal, since ReleaseResources calls Dispose on the runner and
        // then sets the runner to null.
        if (!_disposed)
        {
            ReleaseResources();
            _disposed = true;
        }
    }
    #endregion

    #region "Accesseurs"

    /// <summary>
    /// Synchronized locks on this instance, so reads and writes of _runner from different threads
    /// are serialized.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
    private ProcessRunner GetRunner()
    {
        return _runner;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
    private void SetRunner(ProcessRunner runner)
    {
        _runner = runner;
    }

    #endregion

    #region "Evenements"

    /// <summary>
    ///     Evement d'erreur
    /// </summary>
    public event _evErrorEventHandler _evError
    {
        // Lock-free add: the combined delegate is stored only if the field still holds the value
        // read; if another thread changed it meanwhile, CompareExchange returns the newer value
        // and the loop retries on it.
        add
        {
            // On ajoute des méthodes pour ajouter et supprimer un gestionnaire d’événements
            // à ou pour un événement.

            _evErrorEventHandler current = _evErrorHandler;
            _evErrorEventHandler previous = null;
            do
            {
                previous = current;
                _evErrorEventHandler combined = (_evErrorEventHandler)Delegate.Combine(previous, value);
                // CompareExchange returns the value that was in the field; equal to previous means
                // this thread's write went through and the loop ends.
                current = System.Threading.Interlocked.CompareExchange(ref _evErrorHandler, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }

        remove
        {
            // On ajoute des méthodes pour ajouter et supprimer un gestionnaire d’événements
            // à ou pour un événement.

            _evErrorEventHandler current = _evErrorHandler;
            _evErrorEventHandler previous = null;
            do
            {
                previous = current;
                // Delegate.Remove returns the list unchanged when the handler is absent, so
                // removing an unknown handler just stores the same list back.
                _evErrorEventHandler combined = (_evErrorEventHandler)Delegate.Remove(previous, value);
                current = System.Threading.Interlocked.CompareExchange(ref _evErrorHandler, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }
    }

    /// <summary>
    ///     Evement pour le pourcentage réalisé en fonction d'une durée d'exécution
    /// </summary>
    public event _evPercEventHandler _evPerc
    {
        add
        {
            // On ajoute des méthodes pour ajouter et supprimer un gestionnaire d’événements
            // à ou pour un événement.

            _evPercEventHandler current = _evPercHandler;
            _evPercEventHandler previous = null;
            do
            {
                previous = current;
                _evPercEventHandler combined = (_evPercEventHandler)Delegate.Combine(previous, value);
                current = System.Threading.Interlocked.CompareExchange(ref _evPercHandler, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }

        remove
        {
            // On ajoute des méthodes pour ajouter et supprimer un gestionnaire d’événements
            // à ou pour un événement.

            _evPercEventHandler current = _evPercHandler;
            _evPercEventHandler previous = null;
            do
            {
                previous = current;
                _evPercEventHandler combined = (_evPercEventHandler)Delegate.Remove(previous, value);
                current = System.Threading.Interlocked.CompareExchange(ref _evPercHandler, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }
    }
    #endregion

    #region "Methodes privees"

    /// <summary>
    /// Called once from Dispose; it assumes the runner is still set, because GetRunner().Dispose()
    /// is called without a null check.
    /// </summary>
    private void ReleaseResources()
    {
        GetRunner().Dispose();
        SetRunner(null);

        _errorDescriptions = null;
        _errorDescriptions = null;
    }
    #endregion

    #region "Proprietes"

    /// <summary>
    ///     Le nom (avec le chemin d'accès) de l'exécutable (http://ffmpeg.org/download.html) qui va convertir les différents
    ///     formats
    ///     Par défaut, c'est le dossier de l'exécutable de l'application
    /// </summary>
    public string _FFMPEG_Path
    {
        get => _ffmpegPath;
        set => _ffmpegPath = value;
    }

    /// <summary>
    ///     Représente les boîtes de dialogue dans la classe File Copier.
    /// </summary>
    public UIOption _CopyFile_UIOption
    {
        get => _copyFileUIOption;
        set => _copyFileUIOption = value;
    }

    /// <summary>
    ///     Représente la méthode de gestion des erreurs dans la classe File Copier.
    /// </summary>
    public UICancelOption _CopyFile_UICancelOption
    {
        get => _copyFileUICancelOption;
        set => _copyFileUICancelOption = value;
    }

    /// <summary>
    /// The integer values of these members index _errorDescriptions, so reordering them also
    /// changes which stored text each one reads.
    /// </summary>
    public enum EnumDescriptionError
    {
        FileNotCopied,
        FileNotConverted,
        UndefinedError
    }

    /// <summary>
    ///     Description des erreurs
    /// </summary>
    /// <param name="t">EnumDescriptionError</param>
    /// <param name="value">Valeur</param>
    public void _DescriptionError(EnumDescriptionError t, string value)
    {
        // Any of the three members can be overwritten at any time; the constructor sets the
        // default texts through this same method.
        _errorDescriptions[(int)t] = value;
    }

    /// <summary>
    ///     Durée en millisecondes pendant la lecture des flux du tuyaux de l'exécutable (_FFMPEG_Path)
    /// </summary>
    public long _SleepMS
    {
        get => _sleepMs;
        set => _sleepMs = value;
    }
    #endregion

    #region "Methodes publiques"

    /// <summary>
    ///     Conversion de multimédia
    /// </summary>
    /// <param name="sCmdConversion">Commande de conversion (si vide, copie du fichier)</param>
    /// <param name="sArgument">Les arguments pour la commande</param>
    public bool _Convert(string SourceFile, string TargetFile, string sCmdConversion, string sArgument)
    {
        // This overload discards the built command line that the other overload returns.
        string commandOutput = string.Empty;
        return ConvertCore(SourceFile, TargetFile, sCmdConversion, sArgument, ref commandOutput);
    }

    /// <summary>
    ///     Conversion de multimédia
    /// </summary>
    /// <param name="sCmdConversion">Commande de conversion (si vide, copie du fichier)</param>
    /// <param name="sArgument">Les arguments pour la commande</param>
    /// <param name="sCommandOutput">La commande complète</param>
    public bool _Convert(string SourceFile, string TargetFile, string sCmdConversion, string sArgument, ref string sCommandOutput)
    {
        return ConvertCore(SourceFile, TargetFile, sCmdConversion, sArgument, ref sCommandOutput);
    }

    /// <summary>
    /// Returns true only when the file ends up at the target: a successful copy in the plain
    /// branch, or a non-empty temporary output that copied. Every failure raises _evError instead
    /// of throwing, and commandOutput is filled in on every path.
    /// </summary>
    private bool ConvertCore(string sourceFile, string targetFile, string command, string arguments, ref string commandOutput)
    {
        var result = false;
        var sbError = new StringBuilder();
        // An empty or null command means no conversion is wanted, so the source is copied with the
        // configured dialog options.
        if (string.IsNullOrEmpty(command))
        {
            // La commande est vide, on peut faire un copier
            if (modFile._Copy(sourceFile, targetFile, _CopyFile_UIOption, _CopyFile_UICancelOption))
            {
                result = true;
            }
            else
            {
                // The message ends with the exception recorded by the shared error module, or with
                // the undefined-error text when none was recorded.
                if (modError._Exception != null)
                    sbError.Append(modError._Exception.Message);
                else
                    sbError.Append(_errorDescriptions[(int)EnumDescriptionError.UndefinedError]);
                // Each Insert goes at position 0, so the four inserts appear in reverse order: the
                // final text is a newline, the source path, the separator, the not-copied text,
                // then the message added above.
                sbError.Insert(0, _errorDescriptions[(int)EnumDescriptionError.FileNotCopied]);
                sbError.Insert(0, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252));
                sbError.Insert(0, sourceFile);
                sbError.Insert(0, Environment.NewLine);
                _evErrorHandler?.Invoke(sbError.ToString());
            }
        }
        else
        {
            // Conversion !

            _state.TempFile = modFile._GetFolderFileName(targetFile) + dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128893336) + modMiscellaneous._Guid_Get() + modFile._GetExtension(targetFile);
            // The placeholders are replaced with the temporary path, not the target path, so the
            // process never writes the target directly; command and arguments are changed in place
            // and later go into commandOutput.
            ReplaceMacros(ref command, ref arguments, sourceFile, _state.TempFile);
            sbError.Append(sourceFile);
            // Any file already at the temporary path is removed so that the size check below can
            // only see output from this run.
            modFile._Delete(_state.TempFile);
            try
            {
                var sCmd = command;
                // Blocks until the process exits; exceptions from starting or reading are caught
                // inside the runner, so this catch only sees failures raised outside them.
                GetRunner().Run(_SleepMS, sCmd, arguments);
            }
            catch (Exception ex)
            {
                sbError.Append(Environment.NewLine);
                sbError.Append(ex.Message);
                modFile._Delete(_state.TempFile);
            }

            // A non-empty temporary file is the only sign of success; the process exit code is
            // never read, so a process that fails after writing some output still counts as
            // converted.
            if (modFile._Size(_state.TempFile) > 0L)
            {
                // on a éffectivement une conversion
                // on force tout en ligne de commande
                if (modFile._Copy(_state.TempFile, targetFile, UIOption.OnlyErrorDialogs, UICancelOption.ThrowException))
                {
                    result = true;
                }
                else
                {
                    if (modError._Exception != null)
                    {
                        sbError.Append(Environment.NewLine);
                        sbError.Append(modError._Exception.Message);
                    }

                    // The message becomes the not-copied text, the separator, the source path,
                    // then any exception text on a new line.
                    sbError.Insert(0, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252));
                    sbError.Insert(0, _errorDescriptions[(int)EnumDescriptionError.FileNotCopied]);
                    _evErrorHandler?.Invoke(sbError.ToString());
                }
            }
            else
            {
                // No usable output: the message becomes the not-converted text, the separator, the
                // source path and any launch error appended above.
                sbError.Insert(0, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252));
                sbError.Insert(0, _errorDescriptions[(int)EnumDescriptionError.FileNotConverted]);
                _evErrorHandler?.Invoke(sbError.ToString());
            }

            // Removes the temporary file on every outcome, whether the copy succeeded or not.
            modFile._Delete(_state.TempFile);
        }

        // Built from the command and arguments after placeholder replacement; in the plain-copy
        // branch the command is empty, and the Trim removes the leading whitespace that leaves.
        commandOutput = command + dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252) + arguments;
        commandOutput = commandOutput.Trim();
        return result;
    }

    /// <summary>
    ///     D'abord remplacer les macros au niveau ligne de commande
    /// </summary>
    private void ReplaceMacros(ref string command, ref string arguments, string sourceFile, string targetFile)
    {
        int index;
        var builder = new StringBuilder();
        // On remplace les macros
        if (!string.IsNullOrEmpty(arguments))
        {
            builder.Clear();
            builder.Append(arguments);
            // Every occurrence of the first placeholder becomes the source path and every
            // occurrence of the second becomes the temporary output path; matching is
            // case-sensitive because StringBuilder.Replace is ordinal.
            _ = builder.Replace(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903532), sourceFile);
            _ = builder.Replace(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903527), targetFile);
            arguments = builder.ToString();
        }

        if (!string.IsNullOrEmpty(command))
        {
            builder.Clear();
            builder.Append(command);
            // The search runs on an upper-cased copy of the command; IndexOf returns -1 when the
            // name is absent, and the test below then leaves the command as it was.
            index = builder.ToString().ToUpper().IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128904015));
            // The FFmpeg folder is put in front of the executable name when the match starts the
            // command, or when the character before it is not a backslash. A backslash there means the
            // command already carries a folder.
            if (index == 0 || (index > 0 && builder.ToString()[index - 1] != '\\'))
            {
                // Ten characters are taken out at the match and replaced by the folder joined to
                // the executable name, so a command that starts with the bare name ends up with
                // the full path.
                builder.Remove(index, 10);
                _ = builder.Insert(index, System.IO.Path.Combine(_FFMPEG_Path, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128904015)));
            }

            command = builder.ToString();
        }

        builder.Clear();
        builder = null;
    }

    /// <summary>
    /// Called once for each non-empty line the process writes. One kind of line sets
    /// _state.DurationMs, and a position line divides its time by that stored duration. Progress
    /// therefore depends on the duration line arriving before the position lines.
    /// </summary>
    private void ParseOutputLine(string outputLine)
    {
        string line;
        int index;
        string upperLine;
        string marker;
        var duration = string.Empty;
        // Leading whitespace is removed so the StartsWith tests below still match indented output
        // lines.
        line = outputLine.TrimStart();
        float percentage;
        long positionMs;
        // A duration line resets the stored duration: it gets the parsed value, or 0 when the text
        // cannot be cut out or converted.
        if (line.ToUpper().StartsWith(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902814)))
        {
            try
            {
                marker = dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902793);
                // The duration text starts just after the marker and is as long as a fixed
                // template string; when the marker is missing, IndexOf gives -1 and the cut starts
                // at marker.Length - 1, so a value is still read from the wrong place.
                duration = line.Substring(line.IndexOf(marker) + marker.Length, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902840).Length);
            }
            catch (Exception)
            {
            }

            if (!string.IsNullOrEmpty(duration))
            {
                try
                {
                    // The text is converted by the shared time module as a string time; any
                    // exception there leaves a duration of 0.
                    _state.DurationMs = modTime._ToMillisecond(modTime.EnumTimeObjectType.String, duration);
                }
                catch (Exception)
                {
                    _state.DurationMs = 0L;
                }
            }
            else
            {
                _state.DurationMs = 0L;
            }
        }
        else
        {
            upperLine = line.ToUpper();
            // A position line is recognised by its start or by either of two substrings anywhere
            // in the upper-cased line.
            if (upperLine.StartsWith(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902826)) || upperLine.IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902878)) >= 0 || upperLine.IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902861)) >= 0)
            {
                // The index is looked up on an upper-cased copy but then used on the original
                // line, which works as long as upper-casing does not change the line's length.
                index = line.ToUpper().IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902851));
                if (index >= 0)
                {
                    try
                    {
                        // Drops everything up to six characters after the match, then cuts the
                        // rest at the next separator, so only the time text is left.
                        line = line.Remove(0, index + 6).Trim();
                        index = line.IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252));
                        if (index >= 0)
                            line = line.Remove(index).Trim();
                        // The time is converted only if it contains one of two expected pieces of
                        // text; otherwise the line is ignored and no event is raised.
                        index = line.IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128898201));
                        if (index < 0)
                            index = line.IndexOf(dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903642));
                        if (index >= 0)
                        {
                            positionMs = modTime._ToMillisecond(modTime.EnumTimeObjectType.String, line);
                            // Position and duration, both in milliseconds, go to the shared
                            // percentage helper; a stored duration of 0 is passed through as it
                            // is, and exceptions here are discarded.
                            percentage = modMiscellaneous._Percentage_Calculate(positionMs, _state.DurationMs);
                            _evPercHandler?.Invoke(percentage);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        marker = string.Empty;
        duration = string.Empty;
        line = string.Empty;
        marker = null;
        duration = null;
        line = null;
        upperLine = null;
    }

    /// <summary>
    ///     Recherche la longueur d'un fichier la commande ffmpeg -i file
    /// </summary>
    public long _LengthFromFFMPEG(string sFile)
    {
        // Runs separately from the shared runner and only reads standard error, so it does not
        // touch the state of any conversion in progress.
        Process process = null;
        string duration;
        string output;
        string marker;
        StreamReader reader = null; // récupération des flux du tuyaux de l'exécutable (_FFMPEG_Path)
        long value;
        long lengthMs = 0L;
        // Clears the shared error slot so that, after the call, it holds only an exception raised
        // here.
        modError._Exception = null;
        process = new Process();

        process.StartInfo.CreateNoWindow = true;
        process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
        process.StartInfo.UseShellExecute = false;
        process.StartInfo.ErrorDialog = false;
        // Only standard error is redirected, so the duration is taken from the executable's error
        // stream.
        process.StartInfo.RedirectStandardError = true;

        process.StartInfo.FileName = System.IO.Path.Combine(_FFMPEG_Path, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902902));
        // The file path is placed between two fixed pieces of text, so any quoting around it comes
        // from those pieces.
        process.StartInfo.Arguments = dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902881) + sFile + dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896741);
        try
        {
            _ = process.Start();
            reader = process.StandardError;
            try
            {
                // The whole stream is read before WaitForExit; waiting first could block forever
                // once the pipe buffer fills and the child stops writing.
                output = reader.ReadToEnd();
            }
            catch (Exception)
            {
                output = string.Empty;
            }

            process.WaitForExit();
            marker = dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902793);
            // Same marker and fixed length as in ParseOutputLine; if the marker is missing the
            // Substring may throw, which is recorded and leaves duration empty so the result stays
            // 0.
            duration = output.Substring(output.IndexOf(marker) + marker.Length, dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128902840).Length);
        }
        catch (Exception ex)
        {
            modError._Exception = ex;
            duration = string.Empty;
        }

        // En fonction du resultat on realise les taches
        if (!string.IsNullOrEmpty(duration))
        {
            try
            {
                // S'il y a une erreur d'analyse on met 0
                if (!long.TryParse(duration.Substring(0, 2) + duration.Substring(3, 2) + duration.Substring(6, 2) + duration.Substring(9, 2) + dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128893099), out value))
                {
                    // The digits at offsets 0-1, 3-4, 6-7 and 9-10 are joined and a fixed suffix
                    // is added; for a text such as 01:02:03.45 this gives 01020345 before the
                    // suffix. A text that does not parse gives 0.
                    value = 0L;
                }

                // The joined number is converted by the time module as a long value; an exception
                // is recorded in the shared error slot and the result stays 0.
                lengthMs = modTime._ToMillisecond(modTime.EnumTimeObjectType.Long, value);
            }
            catch (Exception ex)
            {
                modError._Exception = ex;
            }
        }

        // The process is disposed before the reader taken from it; a failed start still leaves a
        // process object to dispose.
        if (process != null)
            process.Dispose();
        if (reader != null)
            reader.Dispose();
        return lengthMs;
    }
    #endregion

    #region nested type: ProcessRunner

    /// <summary>
    ///     boite à sable pour le traitement
    /// </summary>
    private sealed class ProcessRunner : IDisposable
    {
        /// <summary>
        /// Receives one line of process output, without its line terminator.
        /// </summary>
        public delegate void LineReceivedHandler(string line);

        private bool _disposed;

        /// <summary>
        /// Handlers added through AddLineReceived; updated with the same compare-and-retry loop as
        /// the outer events.
        /// </summary>
        private LineReceivedHandler _lineReceived;
        private Process _process;

        // En lecture depuis StandartError ou Standartoutput
        private bool _readStandardOutput;

        /// <summary>
        /// Only one stream is redirected and one handler hooked, based on the flag; if building the
        /// process throws, _process becomes null and every later Run quietly does nothing because
        /// its catch swallows the error.
        /// </summary>
        public ProcessRunner(bool readStandardOutput = false)
        {
            try
            {
                _readStandardOutput = readStandardOutput;
                _process = new Process();
                _process.StartInfo.UseShellExecute = false;
                _process.StartInfo.CreateNoWindow = true;

                // The same flag decides which handler ReleaseResources removes and which read Run
                // starts and cancels, so it must not change after construction.
                if (_readStandardOutput)
                {
                    _process.StartInfo.RedirectStandardOutput = true;
                    _process.OutputDataReceived += OnOutputDataReceived;
                }
                else
                {
                    _process.StartInfo.RedirectStandardError = true;
                    _process.ErrorDataReceived += OnErrorDataReceived;
                }
            }
            catch (Exception)
            {
                _process = null;
            }
        }

        public void Dispose()
        {
            // Ne changez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        // IDisposable

        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                ReleaseResources();
                _disposed = true;
            }
        }

        /// <summary>
        /// Combines the handler with the current list in a compare-and-retry loop, so concurrent
        /// additions are not lost.
        /// </summary>
        public void AddLineReceived(LineReceivedHandler handler)
        {
            LineReceivedHandler current = _lineReceived;
            LineReceivedHandler previous;
            do
            {
                previous = current;
                var combined = (LineReceivedHandler)Delegate.Combine(previous, handler);
                current = System.Threading.Interlocked.CompareExchange(ref _lineReceived, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }

        public void RemoveLineReceived(LineReceivedHandler handler)
        {
            LineReceivedHandler current = _lineReceived;
            LineReceivedHandler previous;
            do
            {
                previous = current;
                var combined = (LineReceivedHandler)Delegate.Remove(previous, handler);
                current = System.Threading.Interlocked.CompareExchange(ref _lineReceived, combined, current);
            }
            while (!ReferenceEquals(current, previous));
        }

        /// <summary>
        /// Removes the handler that matches the redirected stream before disposing the process;
        /// errors are swallowed, so calling it on a null process just clears the field.
        /// </summary>
        private void ReleaseResources()
        {
            try
            {
                if (_readStandardOutput)
                {
                    _process.OutputDataReceived -= OnOutputDataReceived;
                }
                else
                {
                    _process.ErrorDataReceived -= OnErrorDataReceived;
                }

                _process.Dispose();
            }
            catch (Exception)
            {
            }

            _process = null;
        }

        /// <summary>
        ///     Execution en synchrone avec temps d'adressage
        /// </summary>
        /// <param name="sleepMs">Attente en milliseconde entre deux lecture des tuyaux</param>
        /// <param name="fileName">Nom + chemin de l'exécutable</param>
        /// <param name="arguments">Arguments</param>
        public void Run(long sleepMs, string fileName, string arguments)
        {
            try
            {
                _process.StartInfo.FileName = fileName;
                _process.StartInfo.Arguments = arguments;
                // The same Process object is started again for each call, with the file name and
                // arguments replaced each time.
                _ = _process.Start();
                if (_readStandardOutput)
                {
                    _process.BeginOutputReadLine();
                }
                else
                {
                    _process.BeginErrorReadLine();
                }

                // Polls HasExited until the process ends; with a sleepMs of 0 or less it loops
                // without pausing, and the value is cast to int for Thread.Sleep.
                while (true)
                {
                    if (_process.HasExited)
                        break;
                    if (sleepMs > 0L)
                        Thread.Sleep((int)sleepMs);
                }
            }
            catch (Exception)
            {
            }

            // Asynchronous reading is stopped after the process ends, which allows
            // BeginErrorReadLine or BeginOutputReadLine to be called again on the next run;
            // exceptions, for example when no read was started, are ignored.
            try
            {
                if (_readStandardOutput)
                {
                    _process.CancelOutputRead();
                }
                else
                {
                    _process.CancelErrorRead();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Standard output lines go through the same filter and callback as standard error lines.
        /// </summary>
        private void OnOutputDataReceived(object sender, DataReceivedEventArgs e)
        {
            OnErrorDataReceived(sender, e);
        }

        /// <summary>
        /// Runs on a thread other than the one that called Run; Data is null at the end of the
        /// stream, and those calls as well as empty lines are not forwarded.
        /// </summary>
        private void OnErrorDataReceived(object sender, DataReceivedEventArgs e)
        {
            string data = e.Data;

            // Diffuse l'information vers la clase mère chaque fois qu'il y a une nouvelle sortie.
            if (!string.IsNullOrEmpty(data))
            {
                // Each handler, ParseOutputLine included, runs on this output thread while Run is
                // still polling.
                _lineReceived?.Invoke(data);
            }

            data = string.Empty;
            data = null;
        }
    }
    #endregion
}
