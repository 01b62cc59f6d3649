/*
 * A mutable struct laid out for native share calls, with fields in the same order as the Win32
 * SHARE_INFO_502 structure. The constructor copies a ShareInfo502 field by field through the
 * setters. The security descriptor pointer and the reserved field are left at zero. Strings
 * marshal as UTF-16 because of the Unicode charset.
 */
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.Structs;
using System.Runtime.InteropServices;

/// <summary>
/// Sequential layout places the fields in the order they are declared, so reordering or inserting
/// fields changes what native code reads.
/// </summary>
[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
internal struct NativeShareInfo502
{
    #region Private Fields

    private   string              _netName;
    private   NetworkShareType    _shareType;
    private   string              _remark;
    private   AccessPermissions   _permissions;
    private   int                 _maxUses;
    private   int                 _currentUses;
    private   string              _path;
    private   string              _password;
    /// <summary>
    /// It has no accessor, so it keeps the zero set by this().
    /// </summary>
    private   int                 _reserved;
    /// <summary>
    /// The constructor does not copy this pointer, so it stays zero unless SetSecurityDescriptor is
    /// called.
    /// </summary>
    private   nint                _securityDescriptor;

    #endregion

    #region Public Constructors

    /// <summary>
    /// Calling this() assigns every field first, which allows the setter calls on the struct that
    /// follow.
    /// </summary>
    public NativeShareInfo502(in ShareInfo502 item)
        : this()
    {
        SetNetName(item.NetName);
        SetShareType(item.ShareType);
        SetRemark(item.Remark);
        SetPermissions(item.Permissions);
        SetMaxUses(item.MaxUses);
        SetCurrentUses(item.CurrentUses);
        SetPath(item.Path);
        SetPassword(item.Password);
    }

    #endregion

    #region Methods

    /// <summary>
    /// The readonly getters do not modify the struct, so calling them on an in or readonly instance
    /// needs no defensive copy.
    /// </summary>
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

    #endregion
}
