''' <summary>
''' Attaches one integer, exposed through the Stamp field, to a module, and at most one such
''' attribute is allowed per module.
''' </summary>
<AttributeUsage(AttributeTargets.Module, AllowMultiple:=False, Inherited:=False)>
Friend NotInheritable Class BuildStampAttribute
    Inherits Attribute

    Public ReadOnly Stamp As Integer

    Public Sub New(value As Integer)
        Stamp = value
    End Sub

End Class
