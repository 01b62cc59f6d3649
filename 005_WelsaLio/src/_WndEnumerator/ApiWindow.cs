/*
 * Holds one window's handle, its main title and its class name.
 */
namespace WelsaLio._WndEnumerator
{
    public class ApiWindow
    {
        public nint hWnd;
        public string MainWindowTitle = string.Empty;
        public string ClassName = string.Empty;
    }
}
