/*
 * Lists windows through user32: EnumWindows and EnumChildWindows call back into instance methods.
 * These build an ApiWindow holding handle, class name and title for each window and add matches to
 * instance lists. Top-level results keep only visible windows without a parent, and both kinds can
 * be filtered by class name compared after lowercasing. The returned lists are the instance's own
 * fields, reused and cleared by the next call of the same kind. Exceptions are swallowed, leaving
 * whatever was collected.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace WelsaLio._WndEnumerator
{
    public class CWndEnumerator : IDisposable
    {
        private const int WM_GETTEXT = 13;
        private const int WM_GETTEXTLENGTH = 14;
        /// <summary>
        /// GetClassName copies at most this many characters including the terminating null, so
        /// longer class names come back truncated.
        /// </summary>
        private const int ClassNameCapacity = 64;

        private bool _disposed;

        [DllImport("user32", EntryPoint = "EnumWindows")]
        private static extern int EnumWindows(EnumWindowsProc callback, int lParam);

        [DllImport("user32", EntryPoint = "EnumChildWindows")]
        private static extern int EnumChildWindows(nint parentHandle, EnumWindowsProc callback, int lParam);

        [DllImport("user32", EntryPoint = "GetClassName")]
        private static extern int GetClassName(nint hwnd, StringBuilder className, int maxCount);

        [DllImport("user32", EntryPoint = "IsWindowVisible")]
        private static extern int IsWindowVisible(nint hwnd);

        [DllImport("user32", EntryPoint = "GetParent")]
        private static extern int GetParent(nint hwnd);

        [DllImport("user32", EntryPoint = "SendMessage")]
        private static extern int SendMessage(nint hwnd, int message, int wParam, int lParam);

        [DllImport("user32", EntryPoint = "SendMessage")]
        private static extern int SendMessage(nint hwnd, int message, int wParam, StringBuilder lParam);

        private List<ApiWindow> _childWindows = new List<ApiWindow>();
        private List<ApiWindow> _topLevelWindows = new List<ApiWindow>();
        private string _topLevelClassName = string.Empty;
        private string _childClassName = string.Empty;

        public CWndEnumerator()
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// After the first call the lists are null. The Get methods then hit a
        /// NullReferenceException inside their try and return null.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                ReleaseLists();
                _disposed = true;
            }
        }

        private void ReleaseLists()
        {
            try
            {
                _childWindows.Clear();
                _topLevelWindows.Clear();
            }
            catch (Exception)
            {
            }

            _childWindows = null;
            _topLevelWindows = null;
        }

        public List<ApiWindow> GetTopLevelWindows()
        {
            try
            {
                _topLevelWindows.Clear();
                // EnumWindows runs the callback for every window before returning, so the delegate
                // only needs to live for the duration of this call.
                EnumWindows(new EnumWindowsProc(EnumTopLevelWindow), 0);
            }
            catch (Exception)
            {
            }

            return _topLevelWindows;
        }

        /// <summary>
        /// The filter is stored, not reset: after GetTopLevelWindows("Edit"), a later parameterless
        /// call still filters by "Edit". Passing an empty string turns filtering off.
        /// </summary>
        public List<ApiWindow> GetTopLevelWindows(string className)
        {
            _topLevelClassName = className;
            return GetTopLevelWindows();
        }

        public List<ApiWindow> GetChildWindows(nint hwnd)
        {
            try
            {
                _childWindows.Clear();
                EnumChildWindows(hwnd, new EnumWindowsProc(EnumChildWindow), 0);
            }
            catch (Exception)
            {
            }

            return _childWindows;
        }

        public List<ApiWindow> GetChildWindows(nint hwnd, string childClass)
        {
            _childClassName = childClass;
            return GetChildWindows(hwnd);
        }

        private int EnumTopLevelWindow(int hwnd, int lParam)
        {
            return EnumTopLevelWindow(new IntPtr(hwnd), new IntPtr(lParam));
        }

        private int EnumTopLevelWindow(nint hwnd, nint lParam)
        {
            try
            {
                // GetParent returning zero means no parent window. IsWindowVisible returns nonzero
                // for visible windows, which Convert.ToBoolean turns into true.
                if (GetParent(hwnd) == 0 && Convert.ToBoolean(IsWindowVisible(hwnd)))
                {
                    ApiWindow window = CreateApiWindow(hwnd);
                    if (_topLevelClassName.Length == 0 || window.ClassName.ToLower() == _topLevelClassName.ToLower())
                    {
                        _topLevelWindows.Add(window);
                    }
                }
            }
            catch (Exception)
            {
            }

            // Returning 1 tells the enumeration to continue, so a failure on one window does not
            // end the walk.
            return 1;
        }

        private int EnumChildWindow(int hwnd, int lParam)
        {
            return EnumChildWindow(new IntPtr(hwnd), lParam);
        }

        private int EnumChildWindow(nint hwnd, int lParam)
        {
            ApiWindow window = CreateApiWindow(hwnd);
            try
            {
                if (_childClassName.Length == 0 || window.ClassName.ToLower() == _childClassName.ToLower())
                {
                    _childWindows.Add(window);
                }
            }
            catch (Exception)
            {
            }

            return 1;
        }

        private ApiWindow CreateApiWindow(nint hwnd)
        {
            ApiWindow window = new ApiWindow();
            StringBuilder title = new StringBuilder();
            StringBuilder className = new StringBuilder(ClassNameCapacity);
            try
            {
                // The reported length excludes the terminating null, so the buffer gets one more.
                // For example, a four-character title gets capacity 5, which is passed as
                // WM_GETTEXT's maximum.
                int length = SendMessage(hwnd, WM_GETTEXTLENGTH, 0, 0);
                if (length > 0)
                {
                    title = new StringBuilder(length + 1);
                    SendMessage(hwnd, WM_GETTEXT, title.Capacity, title);
                }

                GetClassName(hwnd, className, ClassNameCapacity);
                window.ClassName = className.ToString();
                window.MainWindowTitle = title.ToString();
                window.hWnd = hwnd;
            }
            catch (Exception)
            {
            }

            // A failure in any call above skips all three assignments, so the window keeps its
            // default field values.
            return window;
        }

        private delegate int EnumWindowsProc(int hwnd, int lParam);
    }
}
