' Builds one export item from an imported data row. It reads the advertising category and
' subcategory, composes a certificate string from row fields, and copies identifiers and other
' values. It then hands the item to FillExportItem or LoadExportItem, resolves the area code
' against the area list, and derives exclusion letters from the adv type flags. A taken type of
' "3" changes the certificate layout, the ID column, whether AdvType is read and which fill
' routine runs. Most reads sit in Try blocks with empty Catch clauses, so a bad or missing field
' leaves the item partly filled instead of raising an error.
Imports System.Data.Common
Imports WelsaLio
Imports WelsaLio.Db
Imports WelsaLio.Db.Drivers
Imports WelsaLio.Lang
Imports WelsaLio.Adv
Imports WelsaLio.Zelos._Zelos.modAreaDb
Imports WelsaLio.Zelos._Zelos.modCertificate
Imports WelsaLio.Zelos._Zelos.modCertificateDb

Partial Public Class CZelos

  ''' <summary>
  ''' The outer Try swallows every exception, so the caller always gets an item back.
  ''' GetAreaFullName runs after that Try whether or not a step failed.
  ''' </summary>
  Private Function ReadExportDataFromRecord(ByVal rowImport As DataRow,
                                            ByVal eExport As S_Export,
                                            ByVal AreaList As List(Of S_Area),
                                            ByVal ArrSources As List(Of S_Source),
                                            ByVal ArrAdvTypes As SortedList(Of Long, S_AdvTypes),
                                            ByVal rowImportAdv As DataRow(),
                                            ByVal DicAdvCategory As Dictionary(Of Long, S_AdvCategory),
                                            ByVal DicSubCategory As Dictionary(Of Long, S_SubCategory),
                                            ByVal bIsLatestCerti As Boolean,
                                            ByVal db As CDatabase) As CExportItem

    ' The wrapper lets its MatchesAreaId and MatchesAreaIdCopy methods be passed to
    ' AreaList.FindIndex as predicates for this row.
    Dim EImportAdv As AreaRowFilter
    EImportAdv = New AreaRowFilter
    EImportAdv.AreaRow = rowImport
    Dim exportItem As New CExportItem
    Dim sTakenType As String
    Dim sCertificate As String = String.Empty
    Dim iAdvCode As Integer
    Dim iAreaIndex, iChannelIndex As Integer
    Dim EAdvCategory As S_AdvCategory
    Dim sAdvCategory As String
    Dim sSubCategory As String
    Dim iAdvType As Long
    Dim iAdvTypeIndex As Integer
    Try
      'Read Adv Category
      EAdvCategory = AdvCategories.ReadAdvCategoryFromRecord(EImportAdv.AreaRow, DicAdvCategory)

      'Read Subcategory
      sSubCategory = String.Empty
      Try
        ' If the subcategory column is DBNull or not numeric, CLng throws and sSubCategory stays
        ' empty. An id missing from DicSubCategory also leaves it empty.
        Dim lSubCategoryId As Long = CLng(EImportAdv.AreaRow(modClasses.CExportRules.IIdx))
        Dim subcat As New S_SubCategory
        If DicSubCategory.TryGetValue(lSubCategoryId, subcat) Then
          sSubCategory = subcat.Description
        End If
      Catch
      End Try

      sTakenType = EImportAdv.AreaRow(modClasses.CExportRules.takenTypeIdx).ToString
      ' Val reads only the leading numeric part, so "12ab" gives 12 and a non-numeric text gives
      ' 0.
      iAdvCode = CInt(Val(EImportAdv.AreaRow(modClasses.CExportRules.idxAdvCode)))
      Try
        ' Fields are joined with "00" separators and end with the taken type and
        ' certificateSuffix. With code 5 and national code 7 the string starts "5007". For taken
        ' type 3, the adv id plus certificateInfix replace the national code, duration and second
        ' fields.
        If sTakenType <> "3" Then
          sCertificate = iAdvCode & "00" & EImportAdv.AreaRow(modClasses.CExportRules.nationalCodeIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.durationIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxSecond) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxMinute) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.ChannelIdx) & "00" & EImportAdv.AreaRow(CExportRules.AreaIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxLastSpot) & "00" & sTakenType & modClasses.CExportRules.certificateSuffix
        Else
          sCertificate = iAdvCode & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxAdvID) & modClasses.CExportRules.certificateInfix & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxMinute) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.ChannelIdx) & "00" & EImportAdv.AreaRow(CExportRules.AreaIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxLastSpot) & "00" & sTakenType & modClasses.CExportRules.certificateSuffix
        End If
      Catch
        ' If the first attempt throws, this retries with the non-3 layout. The concatenation is
        ' evaluated before the assignment, so a second failure leaves sCertificate empty.
        Try
          sCertificate = iAdvCode & "00" & EImportAdv.AreaRow(modClasses.CExportRules.nationalCodeIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.durationIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxSecond) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxMinute) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.ChannelIdx) & "00" & EImportAdv.AreaRow(CExportRules.AreaIdx) & "00" & EImportAdv.AreaRow(modClasses.CExportRules.idxLastSpot) & "00" & sTakenType & modClasses.CExportRules.certificateSuffix
        Catch
        End Try
      End Try

      exportItem.Certificate = sCertificate
      Try
        ' Taken type 3 takes its ID from the adv id column. If that read throws, the identifier
        ' column is tried instead.
        If sTakenType <> "3" Then
          exportItem.ID = EImportAdv.AreaRow(modClasses.CExportRules.idxIdentifier)
        Else
          exportItem.ID = EImportAdv.AreaRow(modClasses.CExportRules.idxAdvID)
        End If
      Catch
        Try
          exportItem.ID = EImportAdv.AreaRow(modClasses.CExportRules.idxIdentifier)
        Catch
        End Try
      End Try

      Try
        exportItem.IDParent = EImportAdv.AreaRow(modClasses.CExportRules.idxParent)
      Catch
      End Try
      Try
        exportItem.ChildType = EImportAdv.AreaRow(modClasses.CExportRules.idxChildType)
      Catch
      End Try
      ' For taken type 3, AdvType is read only when the guarded block throws. Otherwise it keeps
      ' the CExportItem default, and that value decides whether the adv type check below runs.
      Try
        If sTakenType <> "3" Then
          exportItem.AdvType = EImportAdv.AreaRow(modClasses.CExportRules.idxType)
        End If
      Catch
        Try
          exportItem.AdvType = EImportAdv.AreaRow(modClasses.CExportRules.idxType)
        Catch
        End Try
      End Try

      ' These two reads are not guarded. A failure here jumps to the outer Catch and skips every
      ' later step, including area and channel.
      exportItem.Priority = EImportAdv.AreaRow(modClasses.CExportRules.idxPriority)
      exportItem.Position = EImportAdv.AreaRow(modClasses.CExportRules.idxPosition)
      exportItem.IdAdvCategory = EAdvCategory.ID
      exportItem.DesAdvCategory = EAdvCategory.Description

      Try
        exportItem.IdSubCategory = CInt(EImportAdv.AreaRow(modClasses.CExportRules.IIdx))
      Catch

      End Try

      Try
        exportItem.DesSubCategory = sSubCategory
      Catch

      End Try

      Try
        exportItem.CustomerLastName = EImportAdv.AreaRow(modClasses.CExportRules.idxCustomerLastName)
      Catch

      End Try

      ' Rows of other taken types go through FillExportItem with the adv rows. Type-3 rows are
      ' loaded only when the link column holds a value.
      If sTakenType <> "3" Then
        FillExportItem(eExport, exportItem, EImportAdv.AreaRow, rowImportAdv, ArrSources)
      Else
        If EImportAdv.AreaRow(modClasses.CExportRules.idxLink) IsNot DBNull.Value Then
          Call LoadExportItem(eExport, exportItem, EImportAdv.AreaRow, ArrSources, bIsLatestCerti, db, iAdvCode)
        End If
      End If

      If EImportAdv.AreaRow(modClasses.CExportRules.idxLink) IsNot DBNull.Value Then
        exportItem.Link = EImportAdv.AreaRow(modClasses.CExportRules.idxLink).ToString
      End If

      ' A null high-priority value matches with MatchesAreaId, and any value other than 1 uses
      ' MatchesAreaIdCopy. When the value is 1, Area is not set here. With no match or an empty
      ' code, the raw area column is used.
      If EImportAdv.AreaRow(modClasses.CExportRules.highPriority_Index) Is DBNull.Value Then
        iAreaIndex = AreaList.FindIndex(AddressOf EImportAdv.MatchesAreaId)
        If iAreaIndex >= 0 Then
          If Not String.IsNullOrEmpty(AreaList(iAreaIndex).Code) Then
            exportItem.Area = AreaList(iAreaIndex).Code
          Else
            exportItem.Area = CStr(EImportAdv.AreaRow(CExportRules.AreaIdx))
          End If
        Else
          exportItem.Area = CStr(EImportAdv.AreaRow(CExportRules.AreaIdx))
        End If
      ElseIf EImportAdv.AreaRow(modClasses.CExportRules.highPriority_Index) <> 1 Then
        iChannelIndex = AreaList.FindIndex(AddressOf EImportAdv.MatchesAreaIdCopy)
        If iChannelIndex >= 0 Then
          If Not String.IsNullOrEmpty(AreaList(iChannelIndex).Code) Then
            exportItem.Area = AreaList(iChannelIndex).Code
          Else
            exportItem.Area = CStr(EImportAdv.AreaRow(CExportRules.AreaIdx))
          End If
        Else
          exportItem.Area = CStr(EImportAdv.AreaRow(CExportRules.AreaIdx))
        End If
      End If

      ' Channel is copied only when the column is not DBNull, so otherwise it keeps its default.
      If EImportAdv.AreaRow(modClasses.CExportRules.ChannelIdx) IsNot DBNull.Value Then
        exportItem.Channel = EImportAdv.AreaRow(modClasses.CExportRules.ChannelIdx)
      End If

      'Check AdvType
      Try
        iAdvType = exportItem.AdvType
        If iAdvType > 0 Then
          ' IndexOfKey returns -1 for a key that is not in the list. In that case
          ' ExcludeIdentifiers is left unset.
          iAdvTypeIndex = ArrAdvTypes.IndexOfKey(iAdvType)

          If iAdvTypeIndex >= 0 Then
            Dim PAdvType As S_AdvTypes = ArrAdvTypes.ElementAt(iAdvTypeIndex).Value

            sAdvCategory = String.Empty

            ' Each flag that is False adds its letter, always in the order I, O, C. For example, I
            ' False, O True and C False give "IC", and three True flags give an empty string.
            If PAdvType.bFlag_I = False Then
              sAdvCategory = sAdvCategory + "I"
            End If
            If PAdvType.bFlag_O = False Then
              sAdvCategory = sAdvCategory + "O"
            End If
            If PAdvType.bFlag_C = False Then
              sAdvCategory = sAdvCategory + "C"
            End If

            exportItem.ExcludeIdentifiers = sAdvCategory
          End If
        End If
      Catch

      End Try

    Catch ex As Exception
    End Try

    ' Runs even when the outer Try stopped early, so it may see a partly filled item.
    GetAreaFullName(eExport, exportItem)

    Return exportItem
  End Function

End Class
