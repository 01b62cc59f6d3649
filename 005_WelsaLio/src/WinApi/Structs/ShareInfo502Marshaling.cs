/*
 * Holds two layouts of the same share record for native calls. ShareInfo502Native copies each
 * string into unmanaged memory and keeps raw pointers, while ShareInfo502Interop keeps managed
 * strings and leaves the conversion to the runtime marshaller under CharSet.Unicode. Both
 * constructors fill their fields from a ShareInfo502 value. Because the layout is sequential, the
 * field order is the native field order.
 */
using System.Runtime.InteropServices;

using WelsaLio.WinApi.Enums;

namespace WelsaLio.WinApi.Structs;

/// <summary>
/// Reordering, removing or inserting a field shifts the offset of every later field, so the
/// declaration order must stay as it is.
/// </summary>
[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
internal readonly ref struct ShareInfo502Native
{
    private readonly nint _netName;
    private readonly NetworkShareType _shareType;
    private readonly nint _remark;
    private readonly AccessPermissions _permissions;
    private readonly int _maxUses;
    private readonly int _currentUses;
    private readonly nint _path;
    private readonly nint _password;
    private readonly int _reserved;
    private readonly nint _securityDescriptor;

    public ShareInfo502Native(in ShareInfo502 value)
    {
        // Zeroing the whole struct first leaves _reserved and _securityDescriptor at zero, because
        // the constructor never assigns them.
        this = default;
        _netName = ToHGlobal(value.NetName);
        _shareType = value.ShareType;
        _remark = ToHGlobal(value.Remark);
        _permissions = value.Permissions;
        _maxUses = value.MaxUses;
        _currentUses = value.CurrentUses;
        _path = ToHGlobal(value.Path);
        _password = ToHGlobal(value.Password);
    }

    /// <summary>
    /// StringToHGlobalUni returns a zero pointer for a null string, so an absent remark or password
    /// becomes a null pointer. Each non-null result is unmanaged memory that has to be released
    /// with Marshal.FreeHGlobal.
    /// </summary>
    private static nint ToHGlobal(string value)
        => Marshal.StringToHGlobalUni(value);
}

/// <summary>
/// Here the string fields stay managed and are marshalled as wide-character pointers when the
/// struct is passed to native code, so no manual allocation happens in this type.
/// </summary>
[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
internal struct ShareInfo502Interop
{
    private string _netName;
    private NetworkShareType _shareType;
    private string _remark;
    private AccessPermissions _permissions;
    private int _maxUses;
    private int _currentUses;
    private string _path;
    private string _password;
    private int _reserved;
    private nint _securityDescriptor;

    public ShareInfo502Interop(in ShareInfo502 value)
    {
        // The default assignment clears _reserved and _securityDescriptor. The security descriptor
        // can then be set only through SetSecurityDescriptor after construction.
        this = default;
        SetNetName(value.NetName);
        SetShareType(value.ShareType);
        SetRemark(value.Remark);
        SetPermissions(value.Permissions);
        SetMaxUses(value.MaxUses);
        SetCurrentUses(value.CurrentUses);
        SetPath(value.Path);
        SetPassword(value.Password);
    }

    public readonly string GetNetName() => _netName;
    public void SetNetName(string value) => _netName = value;

    public readonly NetworkShareType GetShareType() => _shareType;
    public void SetShareType(NetworkShareType value) => _shareType = value;

    public readonly string GetRemark() => _remark;
    public void SetRemark(string value) => _remark = value;

    public readonly AccessPermissions GetPermissions() => _permissions;
    public void SetPermissions(AccessPermissions value) => _permissions = value;

    public readonly int GetMaxUses() => _maxUses;
    public void SetMaxUses(int value) => _maxUses = value;

    public readonly int GetCurrentUses() => _currentUses;
    public void SetCurrentUses(int value) => _currentUses = value;

    public readonly string GetPath() => _path;
    public void SetPath(string value) => _path = value;

    public readonly string GetPassword() => _password;
    public void SetPassword(string value) => _password = value;

    public readonly nint GetSecurityDescriptor() => _securityDescriptor;
    public void SetSecurityDescriptor(nint value) => _securityDescriptor = value;
}
