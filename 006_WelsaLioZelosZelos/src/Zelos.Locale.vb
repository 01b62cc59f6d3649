Imports System.Text

Partial Public Class CZelos


#Region "Renamed"

    ''' <summary>
    ''' Returns the index of this table's entry in the parallel _names and _slots arrays, adding an
    ''' entry if the name is new, and fills that slot's column list the first time. tableName must
    ''' not be Nothing, because ToLower on it throws NullReferenceException before any state
    ''' changes. _names and _slots must already be arrays, possibly empty, because their Length is
    ''' read directly.
    ''' </summary>
    Private Function FindOrAddField(ByVal tableName As String) As Integer

        ' srNme holds the lowercased table name without any prefix, while nme becomes the full
        ' lookup key. The two differ whenever a prefix is set, and the Select below tests srNme,
        ' so the prefix plays no part in which layout is chosen.
        Dim srNme As String
        ' Index first holds the result of the lookup, -1 when the key is absent. It then holds the
        ' position of the new or found entry, which is both the function's result and the way the
        ' code reaches the matching slot.
        Dim Index As Integer
        ' ToLower follows the current culture's casing rules. Inputs that differ only in case,
        ' such as "Abc" and "ABC", produce one key and share one slot.
        Dim nme As String = tableName.ToLower()
        ' Counter for the closing pass that sets Number on each entry of the freshly built column
        ' list.
        Dim i As Integer

        ' The prefix is lowercased too and joined to the name with a separator taken from the
        ' string table. The same table under two prefixes therefore gets two separate slots.
        ' IsNullOrEmpty treats both Nothing and "" as no prefix, so the key is then just the
        ' lowercased name.
        If Not String.IsNullOrEmpty(_Connection.Prefix) Then _
            nme = _Connection.Prefix.ToLower() & StringTable.GetString(2006601695) & nme

        ' Array.IndexOf compares with String.Equals, an exact ordinal match, and returns -1 when
        ' the key is absent. A repeat call with the same key returns the existing index and adds
        ' nothing.
        Index = Array.IndexOf(_names, nme)

        ' Keys are added only in this branch. On the very first call both arrays are empty and
        ' IndexOf returns -1, so the resize below to upper bound 0 gives one element and the first
        ' key gets index 0. A call whose key is already present skips the branch and leaves both
        ' array lengths unchanged.
        If Index < 0 Then
            ' ReDim Preserve with an upper bound equal to the old Length adds exactly one element
            ' and keeps the existing ones. For example, with 3 names the new upper bound is 3, so
            ' there are 4 elements and the new key goes at index 3. Each new key copies the whole
            ' array, so registering n names costs about n squared element copies in total.
            ReDim Preserve _names(_names.Length)
            ' This is read after the resize, so it is the index of the element just added.
            Index = _names.Length - 1
            ' The stored key is the full one, prefix included, so a later IndexOf with the same
            ' table and prefix finds this entry. A different prefix builds a different key and
            ' lands in the branch again, getting its own entry and slot.
            _names(Index) = nme
            ' _slots grows by its own length, not by the length of _names. The two arrays stay
            ' index-aligned only if they had equal lengths before this call, and every index this
            ' function returns depends on that.
            ReDim Preserve _slots(_slots.Length)
            ' The new slot gets an empty array rather than Nothing, so the Count test below reads
            ' zero and the column list is built straight away.
            _slots(Index).Columns = New ColumnValue() {}
        End If

        ' The return value is set before the column list is built, so the caller gets the same
        ' index whether or not the name matches a known table.
        FindOrAddField = Index

        ' The list is built only while the slot has no entries. Once it is filled, later calls for
        ' the same key skip this block and keep the existing names and numbers.
        If _slots(Index).Columns.Count < 1 Then

            ' Each .Columns inside this block refers to the slot at Index. Nothing in the block
            ' changes Index, so every write below goes to the slot whose position is returned to
            ' the caller.
            With _slots(Index)
                ' Each Case below allocates a new array anyway.
                ' This line only drops the empty array first.
                .Columns = Nothing

                ' The layout is chosen from the bare lowercased name without the prefix. Every
                ' prefixed form of one table therefore gets the same column names, each in its own
                ' slot.
                srNme = tableName.ToLower()

                ' Case labels are compared as strings, and srNme is always lowercase. Under VB's
                ' default binary comparison, a label matches only if its string table entry is
                ' also lowercase.
                Select Case srNme
                    ' Select Case evaluates its labels top to bottom and calls GetString once for
                    ' each label until one equals srNme. A name that matches no label therefore
                    ' costs one lookup per label before Case Else runs. If two labels ever yield
                    ' the same string, only the earlier label's layout is used.
                    Case StringTable.GetString(2006601687)
                        ' ReDim takes an upper bound, so the list has one entry for each index
                        ' from 0 to the enum's maximum, and Columns(n) holds the column for enum
                        ' value n. Only the index matters, not the order of the lines below. An
                        ' index that is never assigned keeps a Nothing name. Assigning an index
                        ' above the enum's maximum throws IndexOutOfRangeException. Here, names
                        ' cover every index from 0 to 36.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(OrderFieldCodes)))
                        ' Every layout in this Select puts the same string table entry at index 0.
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Apart from index 0, the pair at 12 and 13, and index 29, each entry in
                        ' this layout appears in no other layout of this Select. The shared ids
                        ' mean that changing what one id resolves to changes the column name in
                        ' every layout that uses it, not only here.
                        .Columns(1).Name = StringTable.GetString(2006595272)
                        .Columns(2).Name = StringTable.GetString(2006595117)
                        .Columns(3).Name = StringTable.GetString(2006595093)
                        .Columns(4).Name = StringTable.GetString(2006595198)
                        .Columns(5).Name = StringTable.GetString(2006595183)
                        .Columns(6).Name = StringTable.GetString(2006595162)
                        .Columns(7).Name = StringTable.GetString(2006595151)
                        .Columns(8).Name = StringTable.GetString(2006595137)
                        .Columns(9).Name = StringTable.GetString(2006595507)
                        .Columns(10).Name = StringTable.GetString(2006595493)
                        .Columns(11).Name = StringTable.GetString(2006595470)
                        ' Indices 12 and 13 get an adjacent pair of entries that recurs in many
                        ' layouts at other positions. Examples are 4 and 5 in CustomerFieldCodes,
                        ' 15 and 16 in Enum_ContractScheduler and 7 and 8 in TicketFieldCodes. The
                        ' number a column gets therefore depends on the table, not on its name.
                        .Columns(12).Name = StringTable.GetString(2006591894)
                        .Columns(13).Name = StringTable.GetString(2006591877)
                        .Columns(14).Name = StringTable.GetString(2006595457)
                        .Columns(15).Name = StringTable.GetString(2006595567)
                        .Columns(16).Name = StringTable.GetString(2006600592)
                        .Columns(17).Name = StringTable.GetString(2006595528)
                        .Columns(18).Name = StringTable.GetString(2006595382)
                        .Columns(19).Name = StringTable.GetString(2006595368)
                        .Columns(20).Name = StringTable.GetString(2006595338)
                        .Columns(21).Name = StringTable.GetString(2006595449)
                        .Columns(22).Name = StringTable.GetString(2006595418)
                        .Columns(23).Name = StringTable.GetString(2006595400)
                        .Columns(24).Name = StringTable.GetString(2006595355)
                        ' Index 30 is written before 25 to 29. The array ends up the same, since
                        ' each name goes to its own index.
                        .Columns(30).Name = StringTable.GetString(2006593723)
                        .Columns(25).Name = StringTable.GetString(2006593705)
                        .Columns(26).Name = StringTable.GetString(2006593682)
                        .Columns(27).Name = StringTable.GetString(2006593787)
                        .Columns(28).Name = StringTable.GetString(2006593763)
                        ' The entry at index 29 is also the name at index 2 of the Enum_Vat
                        ' layout, the only other place it appears.
                        .Columns(29).Name = StringTable.GetString(2006593742)
                        .Columns(31).Name = StringTable.GetString(2006593584)
                        .Columns(32).Name = StringTable.GetString(2006593558)
                        .Columns(33).Name = StringTable.GetString(2006593663)
                        .Columns(34).Name = StringTable.GetString(2006593636)
                        .Columns(35).Name = StringTable.GetString(2006593616)
                        .Columns(36).Name = StringTable.GetString(2006593980)

                    ' This layout overlaps heavily with ProductFieldCodes. Its last three entries
                    ' and its index 1 entry all reappear there at other indices.
                    Case StringTable.GetString(2006601670)
                        ' Names cover indices 0 to 6.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(CustomerFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 1's entry recurs at index 2 of the ProductFieldCodes and
                        ' ReturnFieldCodes layouts and at index 3 of PriceListFieldCodes. One name
                        ' can therefore carry different column numbers in different tables.
                        .Columns(1).Name = StringTable.GetString(2006591932)
                        .Columns(2).Name = StringTable.GetString(2006600700)
                        ' Index 3's entry appears in only one other layout, at index 14 of
                        ' Enum_Companies.
                        .Columns(3).Name = StringTable.GetString(2006591907)
                        ' Indices 4, 5 and 6 reuse the entries that the ProductFieldCodes layout
                        ' places at 8, 9 and 12.
                        .Columns(4).Name = StringTable.GetString(2006591894)
                        .Columns(5).Name = StringTable.GetString(2006591877)
                        .Columns(6).Name = StringTable.GetString(2006591971)

                    ' All thirteen indices get a name, so after the closing loop no entry of this
                    ' layout is left with a Nothing name.
                    Case StringTable.GetString(2006601528)
                        ' Names cover indices 0 to 12, written out of index order. Each still
                        ' lands at its own index.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ProductFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(8).Name = StringTable.GetString(2006591894)
                        .Columns(3).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006596851)
                        ' Of indices 5 to 7, only index 5's entry is shared with another table, at
                        ' index 2 of the RegionFieldCodes layout. Indices 6 and 7 belong to this
                        ' layout alone.
                        .Columns(5).Name = StringTable.GetString(2006600684)
                        .Columns(6).Name = StringTable.GetString(2006600668)
                        .Columns(7).Name = StringTable.GetString(2006600651)
                        .Columns(9).Name = StringTable.GetString(2006591877)
                        .Columns(2).Name = StringTable.GetString(2006591932)
                        .Columns(4).Name = StringTable.GetString(2006587142)
                        ' Index 10's entry is shared with index 2 of Enum_Products, index 1 of
                        ' TableFieldCodes39 and index 4 of ChannelFieldCodes.
                        .Columns(10).Name = StringTable.GetString(2006583521)
                        .Columns(11).Name = StringTable.GetString(2006587205)
                        .Columns(12).Name = StringTable.GetString(2006591971)

                    Case StringTable.GetString(2006601519)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(SupplierFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 1's entry is one of the most reused after index 0. It also sits at
                        ' index 6 of AccountFieldCodes, 3 of RegionFieldCodes, 2 of
                        ' TableFieldCodes19 and 7 of GroupFieldCodes, among others.
                        .Columns(1).Name = StringTable.GetString(2006584363)
                        .Columns(2).Name = StringTable.GetString(2006600506)

                    ' This layout matches the TableFieldCodes6 layout entry for entry, and its
                    ' three entries also open the LedgerFieldCodes layout. Editing one of these
                    ' three layouts does not change the others.
                    Case StringTable.GetString(2006601498)
                        ' Names cover indices 0 to 2, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ShipmentFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006596851)

                    ' Same two entries at the same two indices as the ContactFieldCodes layout
                    ' further down, so both tables resolve to identical column names.
                    Case StringTable.GetString(2006601480)
                        ' Names cover indices 0 and 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(WarehouseFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)

                    ' Identical to the ShipmentFieldCodes layout: the same entry at each of
                    ' indices 0, 1 and 2.
                    Case StringTable.GetString(2006601590)
                        ' Names cover indices 0 to 2, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes6)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006596851)

                    Case StringTable.GetString(2006601572)
                        ' Names cover indices 0 to 7.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(AccountFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        ' Index 2's entry is shared with index 7 of Enum_ContractSchedulerDetail.
                        ' Index 3's entry appears in no other layout.
                        .Columns(2).Name = StringTable.GetString(2006586631)
                        .Columns(3).Name = StringTable.GetString(2006586745)
                        .Columns(4).Name = StringTable.GetString(2006600493)
                        .Columns(5).Name = StringTable.GetString(2006600478)
                        .Columns(6).Name = StringTable.GetString(2006584363)
                        ' Index 7's entry recurs in several other layouts, for example index 15 of
                        ' Enum_Invoices, 11 of Enum_BillBook, 5 of ChannelFieldCodes and 3 of
                        ' Enum_ContractScheduler.
                        .Columns(7).Name = StringTable.GetString(2006582444)

                    Case StringTable.GetString(2006601563)
                        ' Names cover indices 0 to 5, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(LedgerFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006596851)
                        ' Indices 3 to 5 are what set this layout apart from ShipmentFieldCodes
                        ' and TableFieldCodes6. None of these three entries appears in any other
                        ' layout.
                        .Columns(3).Name = StringTable.GetString(2006583933)
                        .Columns(4).Name = StringTable.GetString(2006583907)
                        .Columns(5).Name = StringTable.GetString(2006583918)

                    Case StringTable.GetString(2006601546)
                        ' Names cover indices 0 to 10, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ReturnFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006591932)
                        .Columns(1).Name = StringTable.GetString(2006596851)
                        ' From index 3 on, this layout reuses PriceListFieldCodes entries. Index 3
                        ' matches its index 4, indices 4 to 8 match its 11 to 15, and 9 and 10
                        ' match its 16 and 17.
                        .Columns(3).Name = StringTable.GetString(2006596837)
                        .Columns(4).Name = StringTable.GetString(2006596610)
                        .Columns(5).Name = StringTable.GetString(2006596727)
                        .Columns(6).Name = StringTable.GetString(2006596712)
                        .Columns(7).Name = StringTable.GetString(2006596702)
                        .Columns(8).Name = StringTable.GetString(2006596690)
                        .Columns(9).Name = StringTable.GetString(2006591894)
                        .Columns(10).Name = StringTable.GetString(2006591877)

                    ' Every index from 0 to 17 is named, so the enum's maximum and the highest
                    ' index written here agree.
                    Case StringTable.GetString(2006599871)
                        ' Names cover indices 0 to 17. Indices 4 to 7 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TaskFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006583187)
                        .Columns(2).Name = StringTable.GetString(2006595845)
                        .Columns(3).Name = StringTable.GetString(2006595953)
                        ' Index 7's entry is also index 23 of GroupFieldCodes. Index 3's entry and
                        ' index 2's entry appear in no other layout.
                        .Columns(7).Name = StringTable.GetString(2006595897)
                        .Columns(4).Name = StringTable.GetString(2006600469)
                        ' Indices 5 and 6 hold the same pair as indices 2 and 3 of Enum_Packet and
                        ' 8 and 9 of RegionFieldCodes.
                        .Columns(6).Name = StringTable.GetString(2006596039)
                        .Columns(5).Name = StringTable.GetString(2006596055)
                        .Columns(8).Name = StringTable.GetString(2006596851)
                        .Columns(9).Name = StringTable.GetString(2006591894)
                        .Columns(10).Name = StringTable.GetString(2006591877)
                        .Columns(11).Name = StringTable.GetString(2006596690)
                        .Columns(12).Name = StringTable.GetString(2006595885)
                        ' Among indices 12 to 14, only index 12's entry is shared with another
                        ' table, at index 22 of Enum_ContractScheduler.
                        .Columns(13).Name = StringTable.GetString(2006600450)
                        .Columns(14).Name = StringTable.GetString(2006600565)
                        .Columns(15).Name = StringTable.GetString(2006596681)
                        .Columns(16).Name = StringTable.GetString(2006595930)
                        .Columns(17).Name = StringTable.GetString(2006597009)

                    Case StringTable.GetString(2006599855)
                        ' Names cover indices 0 to 4, with 4 written before 3.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractAgents)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006597354)
                        .Columns(2).Name = StringTable.GetString(2006583285)
                        ' Index 4's entry is unique to this layout. Index 3's entry is shared with
                        ' index 3 of AddressFieldCodes, and index 2's entry with index 6 of
                        ' Enum_Invoices.
                        .Columns(4).Name = StringTable.GetString(2006588816)
                        .Columns(3).Name = StringTable.GetString(2006597432)

                    Case StringTable.GetString(2006599830)
                        ' Names cover indices 0 to 8.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractMail)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006597354)
                        ' Indices 2 to 8 hold the same seven entries as indices 2 to 8 of
                        ' Enum_CustomersMail and indices 1 to 7 of Enum_EMail. The three layouts
                        ' differ only at index 1 and in their extra trailing entries.
                        .Columns(2).Name = StringTable.GetString(2006597052)
                        .Columns(3).Name = StringTable.GetString(2006597339)
                        .Columns(4).Name = StringTable.GetString(2006597322)
                        .Columns(5).Name = StringTable.GetString(2006597183)
                        .Columns(6).Name = StringTable.GetString(2006597166)
                        .Columns(7).Name = StringTable.GetString(2006597141)
                        .Columns(8).Name = StringTable.GetString(2006597128)

                    Case StringTable.GetString(2006599810)
                        ' Names cover indices 0 to 9, with 9 written between 6 and 7.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_CustomersMail)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 1 is where this layout departs from Enum_ContractMail, which puts
                        ' a different entry there. The same index 1 entry sits at index 1 of
                        ' TaskFieldCodes and index 2 of DeliveryFieldCodes.
                        .Columns(1).Name = StringTable.GetString(2006583187)
                        .Columns(2).Name = StringTable.GetString(2006597052)
                        .Columns(3).Name = StringTable.GetString(2006597339)
                        .Columns(4).Name = StringTable.GetString(2006597322)
                        .Columns(5).Name = StringTable.GetString(2006597183)
                        .Columns(6).Name = StringTable.GetString(2006597166)
                        ' The extra entry at index 9 is shared with index 6 of DeliveryFieldCodes.
                        .Columns(9).Name = StringTable.GetString(2006597155)
                        .Columns(7).Name = StringTable.GetString(2006597141)
                        .Columns(8).Name = StringTable.GetString(2006597128)

                    Case StringTable.GetString(2006599918)
                        ' Names cover indices 0 to 8.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_EMail)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' The shared run of seven entries starts at index 1 here, one position
                        ' lower than in the other two mail layouts.
                        .Columns(1).Name = StringTable.GetString(2006597052)
                        .Columns(2).Name = StringTable.GetString(2006597339)
                        .Columns(3).Name = StringTable.GetString(2006597322)
                        .Columns(4).Name = StringTable.GetString(2006597183)
                        .Columns(5).Name = StringTable.GetString(2006597166)
                        .Columns(6).Name = StringTable.GetString(2006597141)
                        .Columns(7).Name = StringTable.GetString(2006597128)
                        ' The index 8 entry is also the last entry of the DiscountFieldCodes,
                        ' TableFieldCodes34 and PriceListFieldCodes layouts.
                        .Columns(8).Name = StringTable.GetString(2006596993)

                    Case StringTable.GetString(2006599906)
                        ' Names cover indices 0 to 16. Indices 1 to 9 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(RegionFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(3).Name = StringTable.GetString(2006584363)
                        .Columns(2).Name = StringTable.GetString(2006600684)
                        .Columns(1).Name = StringTable.GetString(2006597354)
                        ' Indices 1, 4, 6 and 7 hold the entries that Enum_ContractScheduler
                        ' places at 5, 6, 7 and 9. The two tables share these names under
                        ' different numbers.
                        .Columns(6).Name = StringTable.GetString(2006607117)
                        .Columns(5).Name = StringTable.GetString(2006600551)
                        .Columns(4).Name = StringTable.GetString(2006600534)
                        .Columns(7).Name = StringTable.GetString(2006583772)
                        .Columns(9).Name = StringTable.GetString(2006596039)
                        .Columns(8).Name = StringTable.GetString(2006596055)
                        .Columns(10).Name = StringTable.GetString(2006591894)
                        .Columns(11).Name = StringTable.GetString(2006591877)
                        .Columns(12).Name = StringTable.GetString(2006596690)
                        .Columns(13).Name = StringTable.GetString(2006588664)
                        ' Indices 13 to 15 appear in no other layout. Index 16's entry is shared
                        ' with index 26 of Enum_ContractScheduler.
                        .Columns(14).Name = StringTable.GetString(2006600523)
                        .Columns(15).Name = StringTable.GetString(2006602939)
                        .Columns(16).Name = StringTable.GetString(2006602920)

                    Case StringTable.GetString(2006599889)
                        ' Names cover every index from 0 to 27, but the order of the lines bears
                        ' no relation to the indices. When adding a name, check the index rather
                        ' than the line position.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractScheduler)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006589305)
                        .Columns(2).Name = StringTable.GetString(2006589288)
                        ' Indices 10 and 11 take a pair that PaymentTermFieldCodes holds at 3 and
                        ' 4 and DeliveryFieldCodes holds at 4 and 5.
                        .Columns(10).Name = StringTable.GetString(2006589257)
                        .Columns(11).Name = StringTable.GetString(2006587576)
                        .Columns(4).Name = StringTable.GetString(2006596851)
                        .Columns(14).Name = StringTable.GetString(2006590952)
                        .Columns(8).Name = StringTable.GetString(2006602911)
                        .Columns(12).Name = StringTable.GetString(2006587565)
                        ' Index 18's entry, like indices 1, 2, 12, 20, 21 and 23 to 25, appears in
                        ' no other layout. The rest of this layout draws on entries shared with
                        ' other tables.
                        .Columns(18).Name = StringTable.GetString(2006587623)
                        .Columns(17).Name = StringTable.GetString(2006596690)
                        .Columns(13).Name = StringTable.GetString(2006587548)
                        .Columns(3).Name = StringTable.GetString(2006582444)
                        .Columns(5).Name = StringTable.GetString(2006597354)
                        .Columns(7).Name = StringTable.GetString(2006607117)
                        .Columns(6).Name = StringTable.GetString(2006600534)
                        .Columns(9).Name = StringTable.GetString(2006583772)
                        .Columns(15).Name = StringTable.GetString(2006591894)
                        .Columns(16).Name = StringTable.GetString(2006591877)
                        .Columns(19).Name = StringTable.GetString(2006602892)
                        .Columns(20).Name = StringTable.GetString(2006587605)
                        .Columns(21).Name = StringTable.GetString(2006587587)
                        .Columns(22).Name = StringTable.GetString(2006595885)
                        .Columns(23).Name = StringTable.GetString(2006587430)
                        .Columns(24).Name = StringTable.GetString(2006587414)
                        .Columns(25).Name = StringTable.GetString(2006587400)
                        .Columns(26).Name = StringTable.GetString(2006602920)
                        .Columns(27).Name = StringTable.GetString(2006603000)

                    Case StringTable.GetString(2006599734)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractSchedulerValid)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 1's entry is also index 3 of Enum_ContractSchedulerDetail, index 1
                        ' of CarrierFieldCodes and index 3 of GroupFieldCodes. Index 2's entry
                        ' recurs in several layouts, for example index 3 of Enum_BillBook.
                        .Columns(1).Name = StringTable.GetString(2006590765)
                        .Columns(2).Name = StringTable.GetString(2006596373)

                    Case StringTable.GetString(2006599704)
                        ' Names cover indices 0 to 11, written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractSchedulerDetail)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 4's entry is shared with index 2 of StockFieldCodes. Index 1's
                        ' entry is shared with index 8 of Enum_ContractScheduler and index 2 of
                        ' AddressFieldCodes.
                        .Columns(4).Name = StringTable.GetString(2006584271)
                        .Columns(2).Name = StringTable.GetString(2006584363)
                        .Columns(1).Name = StringTable.GetString(2006602911)
                        .Columns(3).Name = StringTable.GetString(2006590765)
                        .Columns(9).Name = StringTable.GetString(2006587957)
                        .Columns(10).Name = StringTable.GetString(2006587938)
                        ' Indices 5, 6, 8, 10 and 11 appear in no other layout. Index 9's entry is
                        ' also index 1 of TimeSlotFieldCodes.
                        .Columns(5).Name = StringTable.GetString(2006588116)
                        .Columns(6).Name = StringTable.GetString(2006588103)
                        .Columns(8).Name = StringTable.GetString(2006587918)
                        .Columns(7).Name = StringTable.GetString(2006586631)
                        .Columns(11).Name = StringTable.GetString(2006587904)

                    Case StringTable.GetString(2006599804)
                        ' Names cover indices 0 to 2, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes19)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 2's entry is the widely reused one seen at index 1 of
                        ' SupplierFieldCodes. Index 1's entry belongs to this layout alone.
                        .Columns(2).Name = StringTable.GetString(2006584363)
                        .Columns(1).Name = StringTable.GetString(2006584283)

                    Case StringTable.GetString(2006599792)
                        ' Names cover indices 0 to 6, written in pairs with the higher index
                        ' first.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(DiscountFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Index 1's entry is also index 1 of StockFieldCodes. Indices 2 to 5 are
                        ' unique to this layout.
                        .Columns(2).Name = StringTable.GetString(2006602981)
                        .Columns(1).Name = StringTable.GetString(2006602965)
                        .Columns(4).Name = StringTable.GetString(2006586426)
                        .Columns(3).Name = StringTable.GetString(2006586566)
                        .Columns(5).Name = StringTable.GetString(2006586410)
                        .Columns(6).Name = StringTable.GetString(2006596993)

                    Case StringTable.GetString(2006599779)
                        ' Names cover indices 0 to 3.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(StockFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006602965)
                        ' Index 3's entry appears in no other layout.
                        .Columns(2).Name = StringTable.GetString(2006584271)
                        .Columns(3).Name = StringTable.GetString(2006584258)

                    Case StringTable.GetString(2006599762)
                        ' Names cover indices 0 to 21. Indices 1 to 10 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_ContractTime)))
                        ' Many entries here reappear in TableFieldCodes28 at other indices, so the
                        ' two tables share most of their names but number them differently.
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(5).Name = StringTable.GetString(2006590952)
                        .Columns(7).Name = StringTable.GetString(2006584363)
                        .Columns(8).Name = StringTable.GetString(2006597354)
                        .Columns(4).Name = StringTable.GetString(2006583187)
                        .Columns(6).Name = StringTable.GetString(2006584519)
                        .Columns(6).Name = StringTable.GetString(2006584519)
                        ' Index 1's entry is also index 4 of GroupFieldCodes.
                        .Columns(1).Name = StringTable.GetString(2006584538)
                        ' Indices 2, 3, 9 and 10 carry the entries that TableFieldCodes28 holds at
                        ' 1, 2, 3 and 4. Indices 4, 5, 6 and 11 carry the entries it holds at 8,
                        ' 9, 6 and 10.
                        .Columns(9).Name = StringTable.GetString(2006584708)
                        .Columns(10).Name = StringTable.GetString(2006587548)
                        .Columns(2).Name = StringTable.GetString(2006607166)
                        .Columns(3).Name = StringTable.GetString(2006596373)
                        .Columns(11).Name = StringTable.GetString(2006602892)
                        .Columns(12).Name = StringTable.GetString(2006584436)
                        ' Index 13's entry is also index 13 of GroupFieldCodes, and index 12's is
                        ' index 9 there.
                        .Columns(13).Name = StringTable.GetString(2006584763)
                        .Columns(14).Name = StringTable.GetString(2006607157)
                        .Columns(15).Name = StringTable.GetString(2006587834)
                        .Columns(16).Name = StringTable.GetString(2006602951)
                        .Columns(17).Name = StringTable.GetString(2006585689)
                        .Columns(18).Name = StringTable.GetString(2006607117)
                        .Columns(19).Name = StringTable.GetString(2006607229)
                        .Columns(20).Name = StringTable.GetString(2006607210)
                        .Columns(21).Name = StringTable.GetString(2006607143)

                    Case StringTable.GetString(2006600126)
                        ' Names cover indices 0 to 7, written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(CarrierFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(3).Name = StringTable.GetString(2006596245)
                        .Columns(5).Name = StringTable.GetString(2006588389)
                        .Columns(2).Name = StringTable.GetString(2006584519)
                        .Columns(1).Name = StringTable.GetString(2006590765)
                        .Columns(4).Name = StringTable.GetString(2006584708)
                        ' Indices 5 and 6 reuse the entries that PaymentTermFieldCodes puts at 10
                        ' and 9, so the pair appears in the opposite index order there.
                        .Columns(6).Name = StringTable.GetString(2006588372)
                        .Columns(7).Name = StringTable.GetString(2006596851)

                    Case StringTable.GetString(2006600110)
                        ' Names cover indices 0 to 10.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(PaymentTermFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006584519)
                        .Columns(2).Name = StringTable.GetString(2006588266)
                        .Columns(3).Name = StringTable.GetString(2006589257)
                        .Columns(4).Name = StringTable.GetString(2006587576)
                        .Columns(5).Name = StringTable.GetString(2006596690)
                        ' Index 6's entry is unique to this layout, and index 2's is as well. The
                        ' other nine indices use entries that appear elsewhere.
                        .Columns(6).Name = StringTable.GetString(2006602806)
                        .Columns(7).Name = StringTable.GetString(2006596851)
                        .Columns(8).Name = StringTable.GetString(2006596245)
                        .Columns(9).Name = StringTable.GetString(2006588372)
                        .Columns(10).Name = StringTable.GetString(2006588389)

                    Case StringTable.GetString(2006600090)
                        ' Names cover indices 0 to 12. Indices 1 to 9 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Products)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(3).Name = StringTable.GetString(2006596245)
                        .Columns(2).Name = StringTable.GetString(2006583521)
                        .Columns(1).Name = StringTable.GetString(2006596851)
                        ' Indices 4 to 12 hold entries that no other layout in this Select uses.
                        ' Only indices 0 to 3 overlap with other tables.
                        .Columns(9).Name = StringTable.GetString(2006602791)
                        .Columns(8).Name = StringTable.GetString(2006602775)
                        .Columns(4).Name = StringTable.GetString(2006602760)
                        .Columns(5).Name = StringTable.GetString(2006583498)
                        .Columns(6).Name = StringTable.GetString(2006583359)
                        .Columns(7).Name = StringTable.GetString(2006583344)
                        .Columns(10).Name = StringTable.GetString(2006583302)
                        .Columns(11).Name = StringTable.GetString(2006583420)
                        .Columns(12).Name = StringTable.GetString(2006602878)

                    Case StringTable.GetString(2006600077)
                        ' Names cover indices 0 to 4.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Packet)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        .Columns(2).Name = StringTable.GetString(2006596055)
                        .Columns(3).Name = StringTable.GetString(2006596039)
                        ' Index 4's entry recurs in many layouts, for example index 5 of
                        ' PaymentTermFieldCodes and index 9 of ReceiptFieldCodes.
                        .Columns(4).Name = StringTable.GetString(2006596690)

                    Case StringTable.GetString(2006600190)
                        ' Names cover indices 0 to 3.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_PacketDetail)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Indices 1 and 2 are unique to this layout. Index 3's entry is shared
                        ' with index 3 of MeterFieldCodes and index 7 of RegionFieldCodes.
                        .Columns(1).Name = StringTable.GetString(2006583807)
                        .Columns(2).Name = StringTable.GetString(2006583791)
                        .Columns(3).Name = StringTable.GetString(2006583772)

                    Case StringTable.GetString(2006600174)
                        ' Names cover indices 0 to 11.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes28)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006607166)
                        .Columns(2).Name = StringTable.GetString(2006596373)
                        .Columns(3).Name = StringTable.GetString(2006584708)
                        .Columns(4).Name = StringTable.GetString(2006587548)
                        ' Index 5's entry belongs to this layout alone. Index 11's entry is also
                        ' index 7 of ReceiptFieldCodes.
                        .Columns(5).Name = StringTable.GetString(2006602863)
                        .Columns(6).Name = StringTable.GetString(2006584519)
                        .Columns(7).Name = StringTable.GetString(2006588372)
                        .Columns(8).Name = StringTable.GetString(2006583187)
                        .Columns(9).Name = StringTable.GetString(2006590952)
                        .Columns(10).Name = StringTable.GetString(2006602892)
                        .Columns(11).Name = StringTable.GetString(2006588131)

                    Case StringTable.GetString(2006600161)
                        ' Names cover every index from 0 to 23. Indices 1 to 17 are written in no
                        ' index order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(PriceListFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(6).Name = StringTable.GetString(2006596811)
                        .Columns(7).Name = StringTable.GetString(2006596666)
                        .Columns(9).Name = StringTable.GetString(2006596639)
                        .Columns(16).Name = StringTable.GetString(2006591894)
                        .Columns(14).Name = StringTable.GetString(2006596702)
                        .Columns(2).Name = StringTable.GetString(2006596851)
                        .Columns(13).Name = StringTable.GetString(2006596712)
                        .Columns(10).Name = StringTable.GetString(2006585069)
                        ' Index 1's entry appears in no other layout. The remaining indices all
                        ' share entries with Enum_Companies, ReturnFieldCodes or other tables.
                        .Columns(1).Name = StringTable.GetString(2006596737)
                        .Columns(4).Name = StringTable.GetString(2006596837)
                        .Columns(17).Name = StringTable.GetString(2006591877)
                        .Columns(3).Name = StringTable.GetString(2006591932)
                        .Columns(15).Name = StringTable.GetString(2006596690)
                        .Columns(11).Name = StringTable.GetString(2006596610)
                        .Columns(12).Name = StringTable.GetString(2006596727)
                        ' Indices 5 and 10 hold the entries that Enum_Companies places at 4 and 1.
                        .Columns(5).Name = StringTable.GetString(2006585053)
                        .Columns(8).Name = StringTable.GetString(2006596653)
                        .Columns(18).Name = StringTable.GetString(2006596681)
                        .Columns(19).Name = StringTable.GetString(2006597052)
                        .Columns(20).Name = StringTable.GetString(2006597041)
                        .Columns(21).Name = StringTable.GetString(2006597024)
                        .Columns(22).Name = StringTable.GetString(2006597009)
                        .Columns(23).Name = StringTable.GetString(2006596993)

                    Case StringTable.GetString(2006600145)
                        ' Names cover indices 0 and 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ContactFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)

                    Case StringTable.GetString(2006600128)
                        ' Names cover indices 0 to 3.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(AddressFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006584363)
                        .Columns(2).Name = StringTable.GetString(2006602911)
                        .Columns(3).Name = StringTable.GetString(2006597432)

                    Case StringTable.GetString(2006599980)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(CurrencyFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Indices 0 and 1 match BatchFieldCodes. Index 2's entry is unique to this
                        ' layout.
                        .Columns(1).Name = StringTable.GetString(2006587012)
                        .Columns(2).Name = StringTable.GetString(2006601024)

                    Case StringTable.GetString(2006599962)
                        ' Names cover indices 0 to 4, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes33)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006591932)
                        ' Indices 3 and 4 appear in no other layout. Indices 1 and 2 use the
                        ' common entries that also open several other layouts.
                        .Columns(3).Name = StringTable.GetString(2006602848)
                        .Columns(4).Name = StringTable.GetString(2006587255)

                    Case StringTable.GetString(2006599948)
                        ' Names cover indices 0 to 10, written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes34)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(7).Name = StringTable.GetString(2006596702)
                        .Columns(6).Name = StringTable.GetString(2006596712)
                        .Columns(1).Name = StringTable.GetString(2006583187)
                        .Columns(3).Name = StringTable.GetString(2006596837)
                        .Columns(2).Name = StringTable.GetString(2006591932)
                        .Columns(4).Name = StringTable.GetString(2006596610)
                        .Columns(5).Name = StringTable.GetString(2006596727)
                        ' Indices 2 to 7 match ReturnFieldCodes entry for entry. The two layouts
                        ' differ at index 1 and from index 8 onward, and index 8's entry here is
                        ' unique.
                        .Columns(8).Name = StringTable.GetString(2006597507)
                        .Columns(9).Name = StringTable.GetString(2006591971)
                        .Columns(10).Name = StringTable.GetString(2006596993)

                    Case StringTable.GetString(2006600060)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(BatchFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006587012)
                        .Columns(2).Name = StringTable.GetString(2006596245)

                    Case StringTable.GetString(2006600048)
                        ' Names cover indices 0 to 8. Indices 1 to 4 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes36)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006596837)
                        .Columns(1).Name = StringTable.GetString(2006591932)
                        ' Indices 3 and 4 belong to this layout alone. Index 5's entry is also
                        ' index 6 of VisitFieldCodes.
                        .Columns(4).Name = StringTable.GetString(2006602835)
                        .Columns(3).Name = StringTable.GetString(2006585439)
                        .Columns(5).Name = StringTable.GetString(2006605883)
                        .Columns(6).Name = StringTable.GetString(2006596702)
                        .Columns(7).Name = StringTable.GetString(2006591894)
                        .Columns(8).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600036)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ReportFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Both entries after index 0 appear in no other layout.
                        .Columns(1).Name = StringTable.GetString(2006605923)
                        .Columns(2).Name = StringTable.GetString(2006602818)

                    Case StringTable.GetString(2006600016)
                        ' Names cover indices 0 to 6. Indices 1 to 3 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ServiceFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006601460)
                        .Columns(3).Name = StringTable.GetString(2006588569)
                        ' Index 1's entry is also index 1 of MeterFieldCodes and TicketFieldCodes.
                        ' Index 3's entry is index 2 of MeterFieldCodes and index 8 of
                        ' ReceiptFieldCodes. Indices 2 and 4 are unique.
                        .Columns(1).Name = StringTable.GetString(2006588580)
                        .Columns(4).Name = StringTable.GetString(2006601444)
                        .Columns(5).Name = StringTable.GetString(2006591894)
                        .Columns(6).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600004)
                        ' Names cover indices 0 to 5.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TableFieldCodes39)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006583521)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        ' Index 3's entry is unique to this layout. Indices 4 and 5 end with the
                        ' same widely shared pair seen in ServiceFieldCodes and MeterFieldCodes.
                        .Columns(3).Name = StringTable.GetString(2006601232)
                        .Columns(4).Name = StringTable.GetString(2006591894)
                        .Columns(5).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600373)
                        ' Names cover indices 0 to 6, with 2 written before 1.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(MeterFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(2).Name = StringTable.GetString(2006588569)
                        .Columns(1).Name = StringTable.GetString(2006588580)
                        .Columns(3).Name = StringTable.GetString(2006583772)
                        ' Index 4's entry appears in no other layout.
                        .Columns(4).Name = StringTable.GetString(2006601319)
                        .Columns(5).Name = StringTable.GetString(2006591894)
                        .Columns(6).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600350)
                        ' Names cover indices 0 to 8. Indices 1 to 4 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TicketFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Indices 3 and 4 are unique to this layout. Index 5's entry is shared
                        ' with TableFieldCodes28 and Enum_ContractTime.
                        .Columns(4).Name = StringTable.GetString(2006601721)
                        .Columns(2).Name = StringTable.GetString(2006596245)
                        .Columns(1).Name = StringTable.GetString(2006588580)
                        .Columns(3).Name = StringTable.GetString(2006601609)
                        .Columns(5).Name = StringTable.GetString(2006607166)
                        .Columns(6).Name = StringTable.GetString(2006596690)
                        .Columns(7).Name = StringTable.GetString(2006591894)
                        .Columns(8).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600331)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(NoteFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        ' Index 2's entry belongs to this layout alone.
                        .Columns(2).Name = StringTable.GetString(2006607587)

                    Case StringTable.GetString(2006600435)
                        ' Names cover indices 0 to 7.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(TimeSlotFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006587957)
                        .Columns(2).Name = StringTable.GetString(2006582444)
                        .Columns(3).Name = StringTable.GetString(2006584708)
                        ' Indices 4 to 7 are unique to this layout, while indices 1 to 3 reuse
                        ' entries from other tables.
                        .Columns(4).Name = StringTable.GetString(2006607760)
                        .Columns(5).Name = StringTable.GetString(2006607749)
                        .Columns(6).Name = StringTable.GetString(2006607861)
                        .Columns(7).Name = StringTable.GetString(2006607851)

                    Case StringTable.GetString(2006600406)
                        ' Names cover indices 0 to 7.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(VisitFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Indices 1, 2, 3 and 5 appear in no other layout. Index 7's entry is
                        ' shared with DeliveryFieldCodes, Enum_BillBook and GroupFieldCodes.
                        .Columns(1).Name = StringTable.GetString(2006609322)
                        .Columns(2).Name = StringTable.GetString(2006609312)
                        .Columns(3).Name = StringTable.GetString(2006609302)
                        .Columns(4).Name = StringTable.GetString(2006596373)
                        .Columns(5).Name = StringTable.GetString(2006583508)
                        .Columns(6).Name = StringTable.GetString(2006605883)
                        .Columns(7).Name = StringTable.GetString(2006582459)

                    Case StringTable.GetString(2006600391)
                        ' Names cover indices 0 to 10.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(DeliveryFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006597052)
                        .Columns(2).Name = StringTable.GetString(2006583187)
                        .Columns(3).Name = StringTable.GetString(2006591894)
                        .Columns(4).Name = StringTable.GetString(2006589257)
                        .Columns(5).Name = StringTable.GetString(2006587576)
                        .Columns(6).Name = StringTable.GetString(2006597155)
                        ' Indices 7 and 9 are unique to this layout. Index 10 uses the entry many
                        ' other layouts put at index 1.
                        .Columns(7).Name = StringTable.GetString(2006606179)
                        .Columns(8).Name = StringTable.GetString(2006582459)
                        .Columns(9).Name = StringTable.GetString(2006606162)
                        .Columns(10).Name = StringTable.GetString(2006596245)

                    Case StringTable.GetString(2006600244)
                        ' Names cover indices 0 to 9. Indices 7 and 8 are written before 5 and 6.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ReceiptFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        ' Indices 2, 4, 5 and 6 appear only here. Index 8's entry, however, is the
                        ' one ServiceFieldCodes holds at 3 and MeterFieldCodes holds at 2.
                        .Columns(2).Name = StringTable.GetString(2006609640)
                        .Columns(3).Name = StringTable.GetString(2006582444)
                        .Columns(4).Name = StringTable.GetString(2006609569)
                        .Columns(7).Name = StringTable.GetString(2006588131)
                        .Columns(8).Name = StringTable.GetString(2006588569)
                        .Columns(5).Name = StringTable.GetString(2006609551)
                        .Columns(6).Name = StringTable.GetString(2006609658)
                        .Columns(9).Name = StringTable.GetString(2006596690)

                    Case StringTable.GetString(2006600231)
                        ' Names cover indices 0 to 9. Indices 1 to 6 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(OfferFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(4).Name = StringTable.GetString(2006596245)
                        ' Index 5's entry is also index 12 of GroupFieldCodes. Indices 6 and 7 are
                        ' unique to this layout.
                        .Columns(5).Name = StringTable.GetString(2006584392)
                        .Columns(6).Name = StringTable.GetString(2006606416)
                        .Columns(2).Name = StringTable.GetString(2006583187)
                        .Columns(1).Name = StringTable.GetString(2006597354)
                        .Columns(3).Name = StringTable.GetString(2006597052)
                        .Columns(7).Name = StringTable.GetString(2006606403)
                        .Columns(8).Name = StringTable.GetString(2006591894)
                        .Columns(9).Name = StringTable.GetString(2006591877)

                    Case StringTable.GetString(2006600215)
                        ' Names cover indices 0 to 8. Indices 1 to 5 are written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(ChannelFieldCodes)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(3).Name = StringTable.GetString(2006584363)
                        .Columns(2).Name = StringTable.GetString(2006607117)
                        ' Indices 1, 6, 7 and 8 belong to this layout alone. Indices 2 to 5 reuse
                        ' entries found in RegionFieldCodes and elsewhere.
                        .Columns(1).Name = StringTable.GetString(2006609050)
                        .Columns(5).Name = StringTable.GetString(2006582444)
                        .Columns(4).Name = StringTable.GetString(2006583521)
                        .Columns(6).Name = StringTable.GetString(2006609038)
                        .Columns(7).Name = StringTable.GetString(2006609027)
                        .Columns(8).Name = StringTable.GetString(2006609140)

                    Case StringTable.GetString(2006600199)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Payment)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        ' Index 2's entry appears in no other layout.
                        .Columns(2).Name = StringTable.GetString(2006596227)

                    Case StringTable.GetString(2006600313)
                        ' Names cover indices 0 to 13.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_BillBook)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006597354)
                        .Columns(2).Name = StringTable.GetString(2006597009)
                        .Columns(3).Name = StringTable.GetString(2006596373)
                        ' Indices 4 and 6 hold the pair that Enum_Invoices puts at 8 and 9 and
                        ' Enum_InvoicesDet puts at 7 and 8. Index 8's entry is also index 2 of
                        ' Enum_InvoicesDet.
                        .Columns(4).Name = StringTable.GetString(2006596477)
                        .Columns(5).Name = StringTable.GetString(2006596361)
                        .Columns(6).Name = StringTable.GetString(2006596463)
                        .Columns(7).Name = StringTable.GetString(2006596245)
                        .Columns(8).Name = StringTable.GetString(2006596449)
                        .Columns(9).Name = StringTable.GetString(2006596423)
                        .Columns(10).Name = StringTable.GetString(2006582459)
                        .Columns(11).Name = StringTable.GetString(2006582444)
                        .Columns(12).Name = StringTable.GetString(2006582435)
                        .Columns(13).Name = StringTable.GetString(2006596437)

                    Case StringTable.GetString(2006600296)
                        ' Names cover indices 0 to 6, written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Bank)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        .Columns(5).Name = StringTable.GetString(2006582693)
                        ' Indices 3 and 4 hold the pair that PriceListFieldCodes keeps at 6 and 7
                        ' and Enum_Companies keeps at 5 and 6. Indices 2, 5 and 6 are unique to
                        ' this layout.
                        .Columns(3).Name = StringTable.GetString(2006596811)
                        .Columns(4).Name = StringTable.GetString(2006596666)
                        .Columns(2).Name = StringTable.GetString(2006582704)
                        .Columns(6).Name = StringTable.GetString(2006582683)

                    Case StringTable.GetString(2006600287)
                        ' Names cover indices 0 to 2.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Vat)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006596245)
                        .Columns(2).Name = StringTable.GetString(2006593742)

                    Case StringTable.GetString(2006600277)
                        ' Names cover indices 0 to 15. Indices 5 and 6 are written after 10.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Invoices)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006583194)
                        .Columns(2).Name = StringTable.GetString(2006596373)
                        .Columns(3).Name = StringTable.GetString(2006583187)
                        .Columns(4).Name = StringTable.GetString(2006597009)
                        .Columns(7).Name = StringTable.GetString(2006583271)
                        .Columns(8).Name = StringTable.GetString(2006596477)
                        .Columns(9).Name = StringTable.GetString(2006596463)
                        .Columns(10).Name = StringTable.GetString(2006583255)
                        ' Index 5's entry is unique, like those at indices 1, 7, 10, 11, 13 and
                        ' 14. Index 6's entry is also index 2 of Enum_ContractAgents.
                        .Columns(5).Name = StringTable.GetString(2006583168)
                        .Columns(6).Name = StringTable.GetString(2006583285)
                        .Columns(11).Name = StringTable.GetString(2006583241)
                        .Columns(12).Name = StringTable.GetString(2006582435)
                        .Columns(13).Name = StringTable.GetString(2006583098)
                        .Columns(14).Name = StringTable.GetString(2006583085)
                        .Columns(15).Name = StringTable.GetString(2006582444)

                    Case StringTable.GetString(2006600260)
                        ' Names cover indices 0 to 9, written out of order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_InvoicesDet)))
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        ' Indices 1, 3, 4, 5 and 9 belong to this layout alone. The others also
                        ' appear elsewhere, for example 7 and 8 at indices 4 and 6 of
                        ' Enum_BillBook.
                        .Columns(1).Name = StringTable.GetString(2006581302)
                        .Columns(6).Name = StringTable.GetString(2006596245)
                        .Columns(7).Name = StringTable.GetString(2006596477)
                        .Columns(8).Name = StringTable.GetString(2006596463)
                        .Columns(2).Name = StringTable.GetString(2006596449)
                        .Columns(3).Name = StringTable.GetString(2006581286)
                        .Columns(5).Name = StringTable.GetString(2006581272)
                        .Columns(9).Name = StringTable.GetString(2006581262)
                        .Columns(4).Name = StringTable.GetString(2006581249)

                    Case StringTable.GetString(2006600626)
                        ' Names cover every index from 0 to 17, written in no index order.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(Enum_Companies)))
                        ' Compared with PriceListFieldCodes, indices 2 to 8 here hold its entries
                        ' from indices 3 to 9. Indices 9 to 12 hold its entries from 11 to 14, and
                        ' 15 to 17 match its 15 to 17 directly.
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(1).Name = StringTable.GetString(2006585069)
                        .Columns(5).Name = StringTable.GetString(2006596811)
                        .Columns(6).Name = StringTable.GetString(2006596666)
                        .Columns(8).Name = StringTable.GetString(2006596639)
                        ' Index 13's entry is also index 21 of PriceListFieldCodes, and index 14's
                        ' is index 3 of CustomerFieldCodes.
                        .Columns(13).Name = StringTable.GetString(2006597024)
                        .Columns(16).Name = StringTable.GetString(2006591894)
                        .Columns(12).Name = StringTable.GetString(2006596702)
                        .Columns(11).Name = StringTable.GetString(2006596712)
                        .Columns(3).Name = StringTable.GetString(2006596837)
                        .Columns(14).Name = StringTable.GetString(2006591907)
                        .Columns(17).Name = StringTable.GetString(2006591877)
                        .Columns(2).Name = StringTable.GetString(2006591932)
                        .Columns(15).Name = StringTable.GetString(2006596690)
                        .Columns(9).Name = StringTable.GetString(2006596610)
                        .Columns(10).Name = StringTable.GetString(2006596727)
                        .Columns(4).Name = StringTable.GetString(2006585053)
                        .Columns(7).Name = StringTable.GetString(2006596653)

                    Case StringTable.GetString(2006600610)
                        ' Names cover every index from 0 to 25, and index 0 is not written first.
                        ' The order of the lines here gives no hint of the index layout.
                        ReDim .Columns(_Misc.modMiscellaneous._Enum_GetMax(GetType(GroupFieldCodes)))
                        ' Indices 6, 8, 10, 11, 14, 16 and 18 to 22, 24 and 25 appear in no other
                        ' layout. The remaining indices reuse entries from Enum_ContractTime,
                        ' TaskFieldCodes and other tables.
                        .Columns(19).Name = StringTable.GetString(2006584823)
                        .Columns(20).Name = StringTable.GetString(2006584809)
                        .Columns(23).Name = StringTable.GetString(2006595897)
                        .Columns(21).Name = StringTable.GetString(2006584793)
                        .Columns(9).Name = StringTable.GetString(2006584436)
                        .Columns(12).Name = StringTable.GetString(2006584392)
                        .Columns(0).Name = StringTable.GetString(2006590915)
                        .Columns(7).Name = StringTable.GetString(2006584363)
                        .Columns(24).Name = StringTable.GetString(2006584637)
                        .Columns(18).Name = StringTable.GetString(2006584326)
                        .Columns(25).Name = StringTable.GetString(2006603190)
                        .Columns(6).Name = StringTable.GetString(2006584372)
                        .Columns(2).Name = StringTable.GetString(2006597354)
                        .Columns(8).Name = StringTable.GetString(2006584348)
                        .Columns(1).Name = StringTable.GetString(2006583187)
                        .Columns(5).Name = StringTable.GetString(2006584519)
                        .Columns(3).Name = StringTable.GetString(2006590765)
                        .Columns(4).Name = StringTable.GetString(2006584538)
                        ' Index 13's entry also sits at index 13 of Enum_ContractTime, while index
                        ' 9's entry sits at index 12 there and index 4's at index 1.
                        .Columns(13).Name = StringTable.GetString(2006584763)
                        .Columns(16).Name = StringTable.GetString(2006603168)
                        .Columns(14).Name = StringTable.GetString(2006584745)
                        .Columns(22).Name = StringTable.GetString(2006584776)
                        .Columns(17).Name = StringTable.GetString(2006584708)
                        .Columns(15).Name = StringTable.GetString(2006582459)
                        .Columns(10).Name = StringTable.GetString(2006584420)
                        .Columns(11).Name = StringTable.GetString(2006584404)
                    ' Case Else is reached by any name that matches no label. The new empty array
                    ' leaves Count at 0, so the next call for the same key enters the build block
                    ' again and repeats the full label scan. The index returned is the same each
                    ' time.
                    Case Else
                        ' The empty array gives the loop below a Count of 0, so For i = 0 To -1
                        ' runs no iterations and the slot stays with no entries.
                        .Columns = New ColumnValue() {}
                End Select

                ' Every entry, named or not, gets Number -1 after the names are set, so no entry
                ' keeps the Integer default of 0. This loop runs only when the list was just
                ' built, so a Number set on an existing list is not reset by later calls.
                For i = 0 To .Columns.Count - 1
                    ' For a two-entry layout such as WarehouseFieldCodes, Count is 2 and i runs
                    ' from 0 to 1, so both entries get -1. Only Number is written here, and the
                    ' names set above stay as they are.
                    .Columns(i).Number = -1
                Next
            End With

        End If

        ' Only this local variable is cleared. The key stored at _names(Index) keeps its own
        ' reference, and the Integer result was already set before the build block.
        nme = Nothing

    End Function


#End Region


End Class
