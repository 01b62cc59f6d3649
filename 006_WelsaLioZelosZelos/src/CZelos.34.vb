' Decides whether a play-queue item may be placed at a position of an export list, and counts how
' many positions from a given start pass that test. CountAvailableSlots calls IsSlotAvailable once
' per remaining export index. IsSlotAvailable rejects the item if its MaterialId appears elsewhere
' in the play queue, or inside a window of distance entries on each side of the position in the
' export list. The file also declares two nested data classes for export items and export checks.
Imports WelsaLio.Db
Imports WelsaLio.Adv

Partial Public Class CZelos

    Private Function IsSlotAvailable(position As Integer, _
                                   distance As Integer, _
                                   itemIndex As Integer, _
                                   playQueue As List(Of Placement), _
                                   exportList As List(Of Placement)) As Boolean

        ' itemIndex must be a valid play-queue index, or the indexer throws.
        Dim item As Placement = playQueue(itemIndex)
        Dim result As Boolean = True
        ' Both searches skip the item itself; when itemIndex is the last index, the second search
        ' starts at Count and finds nothing.
        If (playQueue.FindIndex(0, itemIndex, Function(p) p.MaterialId = item.MaterialId) >= 0 OrElse _
            playQueue.FindIndex(itemIndex + 1, Function(p) p.MaterialId = item.MaterialId) >= 0) Then

            ' verifica se il brano è gia presente in coda dei play
            result = False
        ElseIf distance > 0 Then

            ' Verifica finestra di distanza tra 2 brani uguali da file di export, 
            ' alla pos pRow con +/- la differenza param
            Dim diff As Integer
            Dim start As Integer

            ' The window is clamped to the list bounds, with both ends inclusive. For example,
            ' position 5, distance 2 and 10 items give start 3 and diff 5, so indices 3 to 7 are
            ' checked.
            start = Math.Max(position - distance, 0)
            diff = (Math.Min(position + distance, exportList.Count - 1) - start) + 1

            ' With an empty export list, or a position far past the end, diff is zero or negative
            ' and the window check is skipped.
            If diff > 0 Then
                If exportList.FindIndex(start, diff, Function(p) p.MaterialId = item.MaterialId) >= 0 Then
                    result = False
                End If
            End If
        End If

        Return result
    End Function

    Private Function CountAvailableSlots(position As Integer, _
                                     distance As Integer, _
                                     itemIndex As Integer, _
                                     playQueue As List(Of Placement), _
                                     exportList As List(Of Placement)) As Integer

        Dim iNoCheck As Integer = 0
        Dim n As Integer

        ' If position is at or past the list end, the loop does not run and the count is 0.
        For n = position To (exportList.Count - 1)
            Try

                ' The play-queue test does not depend on n, so one duplicate in the queue makes
                ' every slot fail. A position that throws is not counted.
                If IsSlotAvailable(n, distance, itemIndex, playQueue, exportList) Then iNoCheck += 1

            Catch

            End Try

        Next

        Return iNoCheck
    End Function

    Public Function _Waiting() As Boolean

    End Function

    '■■■ Export media file ■■■■■■■■■■■■■■
    Public Class CExportItem
        Public ID As Long
        Public IDParent As Long
        Public ChildType As Integer
        Public AdvType As Long
        Public Priority As Integer
        Public Position As Integer
        Public IdAdvCategory As Integer
        Public DesAdvCategory As String = String.Empty
        Public IdSubCategory As Integer
        Public DesSubCategory As String = String.Empty
        Public extCode As String = String.Empty
        Public spotfile As String = String.Empty
        Public spotfileaudio As String = String.Empty
        Public title As String = String.Empty
        Public title_material As String = String.Empty
        Public bRow As Boolean
        Public markin As Integer
        Public markout As Integer
        Public mixout As Integer
        Public source As String = String.Empty
        Public image As String = String.Empty
        ''' <summary>
        ''' Unlike the other string fields, volume has no initial value and starts as Nothing.
        ''' </summary>
        Public volume As String
        Public copyr1 As String = String.Empty
        Public copyr2 As String = String.Empty
        Public copyr3 As String = String.Empty
        Public copyr4 As String = String.Empty
        Public copyr5 As String = String.Empty
        Public forcefield As Integer
        Public IgnoreMark As Integer
        Public Link As String = String.Empty
        Public Area As String = String.Empty
        Public Channel As String = String.Empty
        Public Certificate As String = String.Empty
        Public ExcludeIdentifiers As String = String.Empty
        Public OrderSort As Long
        Public CustomerLastName As String = String.Empty
        Public CommercialId As String = String.Empty
        Public TableName As String = String.Empty
    End Class

    Public Class CItemExportCheck
        Public dDate As Date
        ''' <summary>
        ''' Each new check starts as OK, with its own empty list.
        ''' </summary>
        Public bOK As Boolean = True
        Public vList As New List(Of String)
    End Class

End Class
