' Builds export items and schedule keys from schedule rows, inside the partial class CZelos.
' FillExportItem finds the media row that matches a schedule row and copies its fields into a
' CExportItem. Where the media row gives nothing, it falls back to schedule-row columns, and it
' calls ResolveSpotPaths once the spot names are final. BuildScheduleKey turns a row into an
' ExportGroup whose code is a kind-dependent prefix plus the text from BuildTimeText.
' AppendExcludeMarkers walks an ordered item list and adds one marker string to chosen items,
' skipping any item that already holds it.
Imports System.Data.Common
Imports System.Globalization
Imports WelsaLio._Base.Notice
Imports WelsaLio._Base.Notice.ModNotice.EnumSourceModule
Imports WelsaLio._Time
Imports WelsaLio.Adv
Imports WelsaLio.Adv.Timecode
Imports WelsaLio.Zelos.modOption
Imports WelsaLio.Zelos.modStructure
Imports Db.Driver

Partial Public Class CZelos

  ''' <summary>
  ''' Fills R_Item in three stages. Media values come first, then schedule-row fallbacks for code,
  ''' spot file and title, and last the media-only fields. Media-only fields are assigned only when
  ''' a media row matched, so otherwise they keep whatever R_Item already held.
  ''' </summary>
  Private Sub FillExportItem(dExportData As S_Export,
                             ByRef R_Item As CExportItem,
                             dRow As DataRow,
                             dtmedia As DataRow(),
                             Sources As List(Of S_Source))

    Dim drmedia As DataRow = Nothing

    ' Without a media manager (None) no media lookup runs, so drmedia stays Nothing and only
    ' schedule-row values are used.
    If dExportData.FromMediaMgr <> modEnum.EnumFromMediaManager.None Then

      ' RowKey stays 0 when the chosen key column is DBNull, so the search then runs with key 0.
      Dim filter As New RowFilter()
      filter.RowKey = 0
      ' With Release = 1 the key comes through Val, so "123abc" gives 123 and non-numeric text
      ' gives 0. The classic column goes through CLng, which throws on non-numeric text.
      If dExportData.Release = 1 Then
        If dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaGuid)) IsNot DBNull.Value Then _
          filter.RowKey = CLng(Val(dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaGuid))))
      Else
        If dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaGuidClassic)) IsNot DBNull.Value Then _
          filter.RowKey = CLng(dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaGuidClassic)))
      End If

      ' Array.Find returns Nothing when no row matches, so an unmatched key is handled the same
      ' way as having no media manager.
      drmedia = Array.Find(dtmedia, AddressOf filter.MatchesRowKey)

    End If

    Dim extCode As String = String.Empty,
        CIDMedia As String = String.Empty,
        spotfile As String = String.Empty,
        spotfileaudio As String = String.Empty,
        title As String = String.Empty,
        title_material As String = String.Empty

    ' Any failure reading the scenario column is swallowed, which leaves title empty.
    Try
      If dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaScenario)) IsNot DBNull.Value Then _
        title = dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaScenario)).ToString
    Catch : End Try


    If drmedia IsNot Nothing Then

      ' DBNull.ToString gives an empty string, so a null media name becomes an empty CommercialId.
      CIDMedia = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaName)).ToString

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaTitle)) IsNot DBNull.Value AndAlso _
         drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaTitle)).ToString <> String.Empty _
      Then
        extCode = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaTitle)).ToString
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotFilename)) IsNot DBNull.Value AndAlso _
         drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotFilename)) <> String.Empty Then
        spotfile = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotFilename)).ToString.Trim
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotAudio)) IsNot DBNull.Value AndAlso _
         drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotAudio)) <> String.Empty Then
        spotfileaudio = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpotAudio)).ToString.Trim
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaDescription)) IsNot DBNull.Value AndAlso
            drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaDescription)) <> String.Empty Then
        title_material = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaDescription)).ToString()
        ' A scenario title from the schedule row wins over the media description. The description
        ' only fills title when the scenario was empty.
        If String.IsNullOrEmpty(title) Then title = title_material
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSource)) IsNot DBNull.Value Then
        Dim msource As String = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSource)))
        ' Both the video and the audio spot names are completed against the same source number. A
        ' non-numeric source parses through Val to 0.
        _CreateCompleteFilename(spotfile, CLng(Val(msource)), Sources)
        _CreateCompleteFilename(spotfileaudio, CLng(Val(msource)), Sources)
      End If

    End If

    ' The schedule-row code is used only when the media row supplied no title text.
    If extCode = String.Empty And dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCode)) IsNot DBNull.Value Then _
      extCode = dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCode)).ToString

    ' Replace removes every occurrence of the audio extension constant, not only a trailing one.
    If spotfile = String.Empty And dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpot)) IsNot DBNull.Value Then _
      spotfile = dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSpot)).ToString _
                    .Replace(modMysql.ExportLine.FILEOUT_AUDIO_EXTENSION, String.Empty)


    ' The password column is the last fallback for title, and it also fills title_material when
    ' the description gave none.
    If String.IsNullOrEmpty(title) And dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaPassword)) IsNot DBNull.Value Then
      title = dRow(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaPassword)).ToString
      If String.IsNullOrEmpty(title_material) Then title_material = title
    End If

    R_Item.extCode = extCode
    R_Item.CommercialId = CIDMedia
    ' Trimming is repeated here because the schedule-row fallback for spotfile was not trimmed.
    R_Item.spotfile = spotfile.Trim
    R_Item.spotfileaudio = spotfileaudio.Trim

    ' ResolveSpotPaths runs after the trimmed spot names are stored on R_Item, so it sees the
    ' final names rather than the raw column values.
    ResolveSpotPaths(R_Item, dRow)

    R_Item.title = title
    R_Item.title_material = title_material

    If drmedia IsNot Nothing Then

      ' bRow records that a media row was matched for this item.
      R_Item.bRow = True

      ' A zero value is treated like a missing one, so markin, markout, mixout and volume are only
      ' overwritten by non-zero media values.
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarktime)) IsNot DBNull.Value AndAlso
            drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarktime)) <> 0 Then
        R_Item.markin = CInt(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarktime)))
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarkTimeOut)) IsNot DBNull.Value AndAlso
            drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarkTimeOut)) <> 0 Then
        R_Item.markout = CInt(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMarkTimeOut)))
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMixtime)) IsNot DBNull.Value AndAlso
            drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMixtime)) <> 0 Then
        R_Item.mixout = CInt(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaMixtime)))
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSource)) IsNot DBNull.Value Then _
        R_Item.source = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaSource)))

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaImage)) IsNot DBNull.Value Then _
        R_Item.image = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaImage)))

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaVolume)) IsNot DBNull.Value AndAlso _
            drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaVolume)) <> 0 Then
        R_Item.volume = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaVolume)))
      End If

      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr1)) IsNot DBNull.Value Then _
        R_Item.copyr1 = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr1)))
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr2)) IsNot DBNull.Value Then _
        R_Item.copyr2 = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr2)).ToString()
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr3)) IsNot DBNull.Value Then _
        R_Item.copyr3 = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr3)).ToString()
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr4)) IsNot DBNull.Value Then _
        R_Item.copyr4 = drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr4)).ToString()
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr5)) IsNot DBNull.Value Then _
        R_Item.copyr5 = CStr(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaCopyr5)))

      ' The NoVideo value goes through ToString before CInt, so numeric text in the column
      ' converts as well as a number.
      If drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaNoVideo)) IsNot DBNull.Value Then _
        R_Item.forcefield = CInt(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaNoVideo)).ToString())

      ' A DBNull or non-numeric IgnoreMark value throws inside the Try, and the error is swallowed
      ' so the previous IgnoreMark stays.
      Try
        R_Item.IgnoreMark = CInt(drmedia(modRTFieldsDef.FieldsMedia(modRTFieldsDef.TableMedia.c_sMediaIgnoreMark)))
      Catch : End Try

    End If

  End Sub

  ''' <summary>
  ''' The date is normalised by FormatDateValue and then parsed with the invariant culture. If
  ''' parsing fails, TryParseExact sets Date3 to DateTime.MinValue.
  ''' </summary>
  Private Function BuildScheduleKey(dRow As DataRow) As ExportGroup
    Dim prefix As String = String.Empty
    Dim dateText As String = FormatDateValue(dRow(StringTable.GetString(2006596373)))

    Dim group As New ExportGroup()
    group.Priority2 = CLng(dRow(StringTable.GetString(2006627402)))
    group.Sequence = CLng(dRow(StringTable.GetString(2006627773)))
    DateTime.TryParseExact(dateText, StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, group.Date3)

    ' Four kind values each map to a prefix. Any other kind leaves the prefix empty, so the code
    ' is only the time text.
    Select Case dRow(StringTable.GetString(2006623940))
      Case StringTable.GetString(2006627758)
        prefix = StringTable.GetString(2006627747)
      Case StringTable.GetString(2006627736)
        prefix = StringTable.GetString(2006627719)
      Case StringTable.GetString(2006624210)
        prefix = StringTable.GetString(2006627836)
      Case StringTable.GetString(2006627828)
        prefix = StringTable.GetString(2006627816)
    End Select

    Dim timeText As String = BuildTimeText(dRow)
    ReadText(dRow)

    Dim keyText As String
    Dim kind As Object = dRow(StringTable.GetString(2006623940))
    If kind = StringTable.GetString(2006627736) OrElse kind = StringTable.GetString(2006627828) Then
      keyText = timeText.ToString()
    Else
      keyText = timeText
    End If

    ' Spaces become underscores, so a time text of "12 30" yields the prefix followed by "12_30".
    group.Code = prefix + keyText.Replace(" "c, "_"c)
    Return group
  End Function

  ''' <summary>
  ''' Returns an empty string when the time column is DBNull or the kind is not one of the four
  ''' handled values.
  ''' </summary>
  Private Function BuildTimeText(dRow As DataRow) As String
    Dim result As String = String.Empty
    Dim value As Object = dRow(StringTable.GetString(2006603902))

    If value IsNot DBNull.Value Then
      Dim kind As Object = dRow(StringTable.GetString(2006623940))
      If kind = StringTable.GetString(2006624210) OrElse kind = StringTable.GetString(2006627758) Then
        ' The number is padded to at least nine digits, then the four characters starting nine
        ' from the end are taken. For example, 83000000 pads to "083000000" and gives "0830". A
        ' value longer than nine digits keeps only its last nine for the slice.
        result = modTime._ToNumber(modTime.EnumTimeObjectType.TimeOfDay, value).ToString().PadLeft(9, "0"c)
        result = result.Substring(result.Length - 9, 4)
      ElseIf kind = StringTable.GetString(2006627828) OrElse kind = StringTable.GetString(2006627736) Then
        ' For the other two kinds the text is used as stored, minus its first character when it
        ' starts with the string-table value.
        If value.ToString().StartsWith(StringTable.GetString(2006590923)) Then
          result = value.ToString().Substring(1)
        Else
          result = value.ToString()
        End If
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Treats both Nothing and DBNull as an empty string.
  ''' </summary>
  Private Function ReadText(dRow As DataRow) As String
    Dim result As String = String.Empty
    Dim value As Object = dRow(StringTable.GetString(2006623785))

    If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
      result = value.ToString()
    End If

    Return result
  End Function

  ''' <summary>
  ''' Works in list order, so it depends on each item's neighbour. A ChildType 1 item marks itself,
  ''' and a ChildType 2 item marks the item before it. The IndexOf check keeps the marker from being
  ''' appended twice.
  ''' </summary>
  Private Sub AppendExcludeMarkers(ByRef Items As List(Of CExportItem))
    For i As Integer = 0 To Items.Count - 1
      Select Case Items(i).ChildType
        Case 1
          If Items(i).ExcludeIdentifiers.IndexOf(StringTable.GetString(2006625093)) < 0 Then
            Items(i).ExcludeIdentifiers &= StringTable.GetString(2006625093)
          End If
        Case 2
          ' A ChildType 2 item at index 0 has no predecessor and marks nothing.
          If i <> 0 Then
            ' The previous item is marked when it has no parent, or is this item's parent, or is a
            ' sibling under the same parent with the same ChildType.
            If Items(i - 1).IDParent = 0 OrElse
               Items(i).IDParent = Items(i - 1).ID OrElse
               (Items(i).IDParent = Items(i - 1).IDParent AndAlso Items(i).ChildType = Items(i - 1).ChildType) Then
              If Items(i - 1).ExcludeIdentifiers.IndexOf(StringTable.GetString(2006625093)) < 0 Then
                Items(i - 1).ExcludeIdentifiers &= StringTable.GetString(2006625093)
              End If
            End If
          End If
      End Select
    Next
  End Sub

End Class
