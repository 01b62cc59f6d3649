Imports WelsaLio.Db
Imports WelsaLio.FileSystem
Imports WelsaLio.Zelos

Partial Public Class CZelos

    Private Sub LoadExportItem(_Export As modStructure.S_Export, item As CExportItem, row As DataRow, sources As List(Of S_Source), _bOpen As Boolean, _DB As CDatabase, customerId As Integer)

        Dim materialRow As DataRow
        Dim _Prefix As String = Nothing
        ' The upper-cased type is used for the prefix choice, for the customer check and in the
        ' certificate text.
        Dim _Type As String = row(StringTable.GetString(2006588372)).ToString.ToUpper

        Select Case _Type
            Case StringTable.GetString(2006622498)
                _Prefix = _Export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006627471)
            Case StringTable.GetString(2006627501)
                _Prefix = _Export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006627456)
            Case StringTable.GetString(2006627489)
                _Prefix = _Export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006602327)
        End Select

        ' A type that matches no case leaves the prefix Nothing, so no table is opened and the
        ' item, including TableName and Certificate, is left as it was.
        If String.IsNullOrEmpty(_Prefix) = False Then
            item.TableName = _Prefix
            Dim _ProdId = StringTable.GetString(2006592522) & _Prefix & StringTable.GetString(2006627573) & row(StringTable.GetString(2006588404))

            Dim rows As DataRow()
            Dim _ID As Integer
            ' The handle must be closed through the same route it was opened by, which the
            ' matching branch at the end keeps.
            If _bOpen = True Then
                _ID = _DB._TBL_Open(_ProdId)
                rows = _DB._TBL_DataRow(_ID)
            Else
                _ID = _OpenTable(_ProdId, String.Empty, String.Empty, True, String.Empty)
                rows = Database._TBL_DataRow(_ID)
            End If

            ' Only the first returned row is used. With no rows the material fields stay
            ' unchanged, but TableName and Certificate are still set.
            If rows.Count > 0 Then
                materialRow = rows(0)
                item.bRow = True
                item.CommercialId = ToStringOrEmpty(materialRow(StringTable.GetString(2006590915)))
                item.extCode = ToStringOrEmpty(materialRow(StringTable.GetString(2006583521)))
                item.title = GetTitle(row, materialRow)
                item.title_material = item.title

                Dim spotFile As String = ToStringOrEmpty(materialRow(StringTable.GetString(2006604218)))
                Dim audioFile As String = ToStringOrEmpty(materialRow(StringTable.GetString(2006623971)))
                Dim source As String = ToStringOrEmpty(materialRow(StringTable.GetString(2006604265)))

                ' Val turns a non-numeric or empty source into 0, and that number is what is
                ' passed along with the source list.
                _CreateCompleteFilename(spotFile, Val(source), sources)
                _CreateCompleteFilename(audioFile, Val(source), sources)

                item.spotfile = spotFile.Trim
                item.spotfileaudio = audioFile.Trim
                item.source = source

                ' This runs after the trimmed names are stored, so the row's prefix and suffix are
                ' applied to trimmed values.
                ResolveSpotPaths(item, row)

                ' Integer.TryParse writes 0 when the text does not parse, so a blank mark field
                ' becomes 0.
                Integer.TryParse(ToStringOrEmpty(materialRow(StringTable.GetString(2006604162))), item.markin)
                Integer.TryParse(ToStringOrEmpty(materialRow(StringTable.GetString(2006604279))), item.markout)
                Integer.TryParse(ToStringOrEmpty(materialRow(StringTable.GetString(2006623955))), item.mixout)

                item.image = ToStringOrEmpty(materialRow(StringTable.GetString(2006604232)))
                item.volume = ToStringOrEmpty(materialRow(StringTable.GetString(2006627554)))
                item.copyr1 = ToStringOrEmpty(materialRow(StringTable.GetString(2006604081)))
                item.copyr2 = ToStringOrEmpty(materialRow(StringTable.GetString(2006604066)))
                item.copyr3 = ToStringOrEmpty(materialRow(StringTable.GetString(2006604055)))
                item.copyr4 = ToStringOrEmpty(materialRow(StringTable.GetString(2006604040)))
                item.copyr5 = ToStringOrEmpty(materialRow(StringTable.GetString(2006604157)))
                item.forcefield = ToStringOrEmpty(materialRow(StringTable.GetString(2006604142)))
                Integer.TryParse(ToStringOrEmpty(materialRow(StringTable.GetString(2006604127))), item.IgnoreMark)

                If _Type = StringTable.GetString(2006627489) Then

                    ' The lookup runs only when the caller passed 0. Because customerId is passed
                    ' ByRef, an id parsed there replaces the 0 and ends up in the certificate
                    ' below.
                    If customerId = 0 Then
                        LoadCustomerLastName(row, materialRow, customerId, item)
                    End If
                End If
            End If

            item.Certificate = customerId &
            StringTable.GetString(2006625149) & row(StringTable.GetString(2006623837)) &
            StringTable.GetString(2006625116) &
            StringTable.GetString(2006601695) & row(StringTable.GetString(2006588404)) &
            StringTable.GetString(2006601695) & row(StringTable.GetString(2006587255)) &
            StringTable.GetString(2006601695) & row(StringTable.GetString(2006590776)) &
            StringTable.GetString(2006601695) & row(StringTable.GetString(2006623837)) &
            StringTable.GetString(2006627543) &
            StringTable.GetString(2006601695) & StringsExt.AddAtEndIf(_Type, StringTable.GetString(2006627533)) &
            StringTable.GetString(2006627525)

            If _bOpen = True Then
                _DB._TBL_Close(_ID)
            Else
                _CloseTable(_ID)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The material row's last name is stored first and stays in place unless the customer table
    ''' returns exactly one row. A non-numeric id makes TryParse set customerId to 0. An empty id
    ''' leaves it untouched.
    ''' </summary>
    Private Sub LoadCustomerLastName(row As System.Data.DataRow, materialRow As DataRow, ByRef customerId As Integer, ByRef item As CExportItem)
        Dim _CrId = ToStringOrEmpty(materialRow(StringTable.GetString(2006627383)))
        Dim _CrLastName = ToStringOrEmpty(materialRow(StringTable.GetString(2006627371)))

        item.CustomerLastName = _CrLastName
        If String.IsNullOrEmpty(_CrId) = False Then
            If Integer.TryParse(_CrId, customerId) = True Then
                Dim _ID = Database._TBL_Open(String.Format(StringTable.GetString(2006627356), _Table.Customer, customerId))
                Dim rows As DataRow() = Database._TBL_DataRow(_ID)
                ' A missing or ambiguous customer result keeps the parsed id in customerId but
                ' keeps the material's last name.
                If (rows Is Nothing = True) OrElse (rows.Length <> 1) Then
                    _CloseTable(_ID)
                    Exit Sub
                End If
                item.CustomerLastName = ToStringOrEmpty(rows(0)(StringTable.GetString(2006627431)))
                _CloseTable(_ID)
            End If
        End If
    End Sub

    Private Function GetTitle(row As System.Data.DataRow, materialRow As DataRow) As String
        ' Only DBNull falls back to the source row's title. An empty string in the material row is
        ' kept as the title.
        Dim _Title = materialRow(StringTable.GetString(2006584404))
        If (_Title Is System.DBNull.Value) Then
            _Title = row(StringTable.GetString(2006587605))
        End If
        GetTitle = ToStringOrEmpty(_Title)
    End Function

    Private Sub ResolveSpotPaths(item As CExportItem, row As DataRow)
        ' A non-empty relative path gets the row's prefix in front. A rooted path is left as it
        ' is, but both kinds still get the suffix. For example, a relative name "a.wav" becomes
        ' prefix & "a.wav" & suffix. An empty path stays empty.
        If String.IsNullOrEmpty(item.spotfile) = False AndAlso WindowsPath.IsPathRooted(item.spotfile) = False Then
            item.spotfile = row(StringTable.GetString(2006624152)) & item.spotfile
        End If
        If String.IsNullOrEmpty(item.spotfile) = False Then
            item.spotfile &= row(StringTable.GetString(2006624133))
        End If

        ' The audio path goes through the same two steps, using the same two row fields.
        If String.IsNullOrEmpty(item.spotfileaudio) = False AndAlso WindowsPath.IsPathRooted(item.spotfileaudio) = False Then
            item.spotfileaudio = row(StringTable.GetString(2006624152)) & item.spotfileaudio
        End If
        If String.IsNullOrEmpty(item.spotfileaudio) = False Then
            item.spotfileaudio &= row(StringTable.GetString(2006624133))
        End If
    End Sub

End Class
