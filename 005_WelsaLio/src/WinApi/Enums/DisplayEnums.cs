/*
 * Numeric display-configuration values for the Windows display configuration API. The [Flags]
 * enums are meant to be combined bitwise, and the plain enums hold a single value each.
 */
using System;

namespace WelsaLio.WinApi.Enums
{
    /// <summary>
    /// Each value is a distinct power of two, so combinations stay unambiguous; for example, Active
    /// | BoostRefreshRate is 17.
    /// </summary>
    [Flags]
    public enum DisplayConfigPathFlags : int
    {
        Active = 1,
        SupportVirtualMode = 8,
        BoostRefreshRate = 16
    }

    [Flags]
    public enum DisplayConfigPathSourceFlags : int
    {
        InUse = 1
    }

    [Flags]
    public enum DisplayConfigPathTargetFlags : int
    {
        /// <summary>
        /// The bits can be combined, so a target that is both in use and forcible reads as 3.
        /// </summary>
        InUse = 1,
        Forcible = 2,
        ForcedAvailabilityBoot = 4,
        ForcedAvailabilityPath = 8,
        ForcedAvailabilitySystem = 16,
        IsHmd = 32
    }

    public enum DisplayConfigRotation
    {
        Identity = 1,
        Rotate90 = 2,
        Rotate180 = 3,
        Rotate270 = 4
    }

    public enum DisplayConfigScaling
    {       
        Identity = 1,
        Centered = 2,
        Stretched = 3,
        AspectRatioCenteredMax = 4,
        Custom = 5,
        /// <summary>
        /// Preferred stands apart from the sequential values 1 through 5 and should not be read as
        /// a sixth step in that run.
        /// </summary>
        Preferred = 128
    }
    
    public enum DisplayConfigScanLineOrdering
    {
        Unspecified = 0,
        Progressive = 1,
        /// <summary>
        /// Interlaced and InterlacedUpperFieldFirst share the value 2, so they compare equal, and
        /// ToString on 2 returns only one of the two names.
        /// </summary>
        Interlaced = 2,
        InterlacedUpperFieldFirst = 2,
        InterlacedLowerFieldFirst = 3,
    }

    public enum DisplayConfigDeviceInfoType : int
    {
        GetSourceName = 1,
        GetTargetName = 2,
        GetTargetPreferredMode = 3,


        GetAdapterName = 4,

        SetTargetPersistence = 5,
        GetTargetBaseType = 6,

        GetSupporVirtualResolution = 7,
        SetSupporVirtualResolution = 8,

        GetAdvancedColorInfo = 9,
        SetAdvancedColorState = 10,

        GetSdrWhiteLevel = 11,

        GetMonitorSpecialization = 12,
        SetMonitorSpecialization = 13,
    }

    /// <summary>
    /// These values are powers of two but have no [Flags] attribute, so a combined value such as
    /// Clone | Extend (6) prints as the number 6.
    /// </summary>
    public enum DisplayConfigTopology
    {
        Internal = 1,
        Clone = 2,
        Extend = 4,
        External = 8,
    }
}
