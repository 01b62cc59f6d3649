/*
 * Names a set of window class strings and classifies a class name against them:
 * IsNotWindowOrDialog compares the name ordinally, so case-sensitively, with each constant in turn
 * and returns a fixed answer on the first match.
 */
using System;

namespace WelsaLio.WinApi.Constants
{
    public static class SystemClasses
    {
        public const string ComboLBox = "ComboLBox";
        public const string DDEMLEvent = "DDEMLEvent";
        public const string MessageOnly = "Message";
        public const string Menu = "#32768";
        public const string DesktopWindow = "#32769";
        public const string DialogBox = "#32770";
        public const string TaskSwitchWindow = "#32771";
        public const string IconTile = "#32772";

        /// <summary>
        ///     Any window that is not of a such system classes these are windows and dialogs.
        /// </summary>
        /// <param name="className">Class name of the window.</param>
        /// <param name="considerNonSystemClasses">Also considers non-system classes as windows or dialog boxes.</param>
        public static bool IsNotWindowOrDialog(string className, bool considerNonSystemClasses = false)
        {
            // The first two checks return false on a match, while every later listed class returns
            // true.
            if (StringComparer.Ordinal.Equals(className, ComboLBox))
            {
                return false;
            }
            if (StringComparer.Ordinal.Equals(className, DDEMLEvent))
            {
                return false;
            }
            // Message, the menu class and the numeric names from #32769 to #32772 all return true.
            if (StringComparer.Ordinal.Equals(className, MessageOnly))
            {
                return true;
            }
            if (StringComparer.Ordinal.Equals(className, Menu))
            {
                return true;
            }
            if (StringComparer.Ordinal.Equals(className, DesktopWindow))
            {
                return true;
            }
            if (StringComparer.Ordinal.Equals(className, DialogBox))
            {
                return true;
            }
            if (StringComparer.Ordinal.Equals(className, TaskSwitchWindow))
            {
                return true;
            }
            if (StringComparer.Ordinal.Equals(className, IconTile))
            {
                return true;
            }
            // Any unlisted name, including null, falls through to the caller's flag; for example
            // "Edit" returns false by default and true when considerNonSystemClasses is set.
            return considerNonSystemClasses;
        }
    }
}
