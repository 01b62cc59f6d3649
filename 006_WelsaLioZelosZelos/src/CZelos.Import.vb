''' <summary>
''' The file handling of the import that no partial file declared.
''' </summary>
Partial Public Class CZelos

    Private Enum ImportAction
        Tbf
        Xml
    End Enum

    ''' <summary>
    ''' The folder the imported files are moved into, below their own folder.
    ''' </summary>
    Private Const _ExportIn As String = "ExportIn"

    Private Shared ReadOnly _SLS As String = IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' A Cyraren import reads its schedules as XML; the other modes read TBF files.
    ''' </summary>
    Private Function _GetFileMode(ByVal sFile As String, ByVal iImport As S_Import) As ImportAction
        If iImport.Mode = EnumImportMode.Cyraren Then Return ImportAction.Xml
        Return ImportAction.Tbf
    End Function

    ''' <summary>
    ''' Moves the file into the folder, creating the folder; a file of the same name there is
    ''' replaced.
    ''' </summary>
    Private Sub _moveTBF(ByVal sFile As String, ByVal sFolder As Object)
        Dim sTarget As String = CStr(sFolder)
        IO.Directory.CreateDirectory(sTarget)
        IO.File.Move(sFile, IO.Path.Combine(sTarget, IO.Path.GetFileName(sFile)), True)
    End Sub

    ''' <summary>
    ''' Adds the first day of each year that has a sub-folder of that name in the folder.
    ''' </summary>
    Private Sub _ExpandDates(ByVal sFolder As String, ByVal vDates As List(Of Date), ByVal bRemoveInitialZeros As Boolean)
        Dim iYear As Integer
        For Each sSub As String In IO.Directory.GetDirectories(sFolder)
            If Integer.TryParse(IO.Path.GetFileName(sSub), iYear) AndAlso iYear > 0 AndAlso iYear < 10000 Then
                If vDates.IndexOf(New Date(iYear, 1, 1)) < 0 Then vDates.Add(New Date(iYear, 1, 1))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The layout of a TBF file is not known here, so none can be read.
    ''' </summary>
    Private Sub _ImportTbfFile(ByVal sFile As String, ByVal vItems As List(Of ImportItem), ByVal bRemoveInitialZeros As Boolean)
        Throw New NotSupportedException("TBF import: the file layout is unknown (" & sFile & ").")
    End Sub

End Class
