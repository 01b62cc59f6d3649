/*
 * Holds the details of one network share as a mutable value type with a property over each field.
 * A single untyped field backs the two security descriptor properties, whose types differ.
 */
using WelsaLio.WinApi.Enums;
using NtApiDotNet;
using System.Security.AccessControl;

namespace WelsaLio.WinApi.Structs;

public struct ShareInfo502
{
    NetworkShareType _shareType;
    /// <summary>
    /// Backs both RawSecurityDescriptor and SecurityDescriptor. Setting either one stores the
    /// object as is, and each getter casts it back, so reading the property whose type differs from
    /// the stored object throws InvalidCastException. A null field reads as null from both.
    /// </summary>
    internal object securityDescriptor;
    string _netName;
    string _remark;
    AccessPermissions _permissions;
    int _maxUses;
    int _currentUses;
    string _path;
    string _password;
    public string NetName { readonly get => _netName; set => _netName = value; }
    public NetworkShareType ShareType { readonly get => _shareType; set => _shareType = value; }
    public string Remark { readonly get => _remark; set => _remark = value; }
    public AccessPermissions Permissions { readonly get => _permissions; set => _permissions = value; }
    public int MaxUses { readonly get => _maxUses; set => _maxUses = value; }
    public int CurrentUses { readonly get => _currentUses; set => _currentUses = value; }
    public string Path { readonly get => _path; set => _path = value; }
    public string Password { readonly get => _password; set => _password = value; }
    public RawSecurityDescriptor RawSecurityDescriptor { readonly get => (RawSecurityDescriptor)securityDescriptor; set => securityDescriptor = value; }
    public SecurityDescriptor SecurityDescriptor { readonly get => (SecurityDescriptor)securityDescriptor; set => securityDescriptor = value; }
}
