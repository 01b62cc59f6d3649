' Loads contract booking rows for a set of areas from the database into in-memory lists, then
' totals bookings for one time slot against that slot's limits. LoadContractTimes joins the area
' IDs of the scheduler details into one list and runs up to three queries. The first query merges
' bookings that start inside the date window into ContractsM. The second appends rows dated before
' a recalculation date to ContractTime. The third appends rows whose seek range overlaps the
' window to AdvImpiegati. CalculateTimesTotals takes a list of ItemRecord entries of that merged
' shape and sums the counts whose resource and job type match the slot's detail rows.
Partial Public Class CZelos

#Region "Private Sub"

	''' <summary>
	''' Nothing is loaded when Periods is empty, since its count is the only thing read from it. A
	''' row that fails to convert is skipped without an error. vbFX is set only when a recalculation
	''' date is present.
	''' </summary>
	Private Sub LoadContractTimes(ByRef PVTStructTime As ContractSchedule, ByVal ContractTime As List(Of modStructure.S_ContractTime), ByVal AdvImpiegati As List(Of TimeEntry), ByRef ContractsM As List(Of ItemRecord), ByVal Periods As List(Of AreaDate), ByVal dteDateStart As DateTime, ByVal dteDateTo As DateTime, ByRef vbFX As Boolean)

		Dim sSQL As String
		Dim sArea As String
		Dim i As Integer
		Dim j As Integer
		Dim iFound As Integer
		Dim Ctr4Adv As ItemRecord
		Dim Item As ItemRecord

		Dim iCount As Integer
		Dim keyFound As Boolean
		Dim ContractTimeTemp As TimeEntry

		ContractTimeTemp = New TimeEntry
		Dim tbl() As DataRow = New DataRow() {}

		If Periods.Count > 0 Then
			sArea = String.Empty

			' For example, details with areas 3 and 7 give "3,7" for the IN filter that all three
			' queries share.
			For i = 0 To PVTStructTime.SchedulerDetails.Count - 1
				If i > 0 Then
					sArea += ","
				End If
				sArea += CStr(PVTStructTime.SchedulerDetails(i).IDArea)
			Next

			sSQL = "SELECT *"
			sSQL += " FROM " & _Table.ContractTime & "," & _Table.Materials & "," & _Table.ContractSchedulerDetail &
				"," & _Table.ContractScheduler & "," & _Table.Products &
				" WHERE ((ContractSchedulerDetail.IDArea IN (" & sArea & ")))"

			' The classification filter is left off for OptionalPeriod searches, so every
			' advertising type in the areas is read.
			If PVTStructTime.SeekSettings.SeekRange <> modEnum.EnumTimeSeekRange.OptionalPeriod Then
				sSQL += " AND ContractTime.IDAdvType=" & PVTStructTime.Classification.ID
			End If

			' The window includes dteDateStart and excludes dteDateTo.
			sSQL += " AND ContractTime.DateStart>=" & Database._Conv_DateTimeToStr(dteDateStart) & " AND ContractTime.DateStart<" & Database._Conv_DateTimeToStr(dteDateTo)

			iCount = Database._TBL_Open(sSQL)
			If iCount >= 0 Then
				tbl = Database._TBL_DataRow(iCount)
				For i = 0 To tbl.Length - 1
					Ctr4Adv = New ItemRecord
					Try
						Ctr4Adv.IDPJ = CLng(tbl(i)("ContractScheduler.ID"))
						Ctr4Adv.IDRisorsa = CInt(tbl(i)("ContractScheduler.IDResource"))
						If tbl(i)("ContractTime.DateStart") IsNot DBNull.Value Then
							Dim cn = tbl(i)("ContractTime.DateStart")
							' A start value with zero ticks leaves Ctr4Adv.DateStart at its
							' default.
							If cn.Ticks > 0 Then
								Ctr4Adv.DateStart = CDate(cn.ToDateTime())
							End If
							cn = Nothing
						End If

						' Each flag becomes 1 only when the filter is set and the row matches it,
						' so after merging it counts the matching rows.
						If PVTStructTime.Classification.IDAdvCategory > 0 Then
							If tbl(i)("ContractScheduler.IDAdvCategory") = PVTStructTime.Classification.IDAdvCategory Then
								Ctr4Adv.iUserADVCategory = 1
							End If
						End If
						If PVTStructTime.Classification.IDSubCategory > 0 Then
							If tbl(i)("ContractScheduler.IDAdvSubCategory") = PVTStructTime.Classification.IDSubCategory Then
								Ctr4Adv.iUserADVSubCategory = 1
							End If
						End If
						If PVTStructTime.CustomerInfo.IDCustomer > 0 Then
							If tbl(i)("ContractScheduler.IDCustomer") = PVTStructTime.CustomerInfo.IDCustomer Then
								Ctr4Adv.iUserADVCustomer = 1
							End If
						End If

						If tbl(i)("IDJobTitole") IsNot DBNull.Value Then
							Ctr4Adv.AdvType2 = CLng(tbl(i)("IDJobTitole"))
						Else
							Ctr4Adv.AdvType2 = 0
						End If

						If tbl(i)("Ordinal") IsNot DBNull.Value Then
							Ctr4Adv.OrdinalState = CInt(tbl(i)("Ordinal"))
						Else
							Ctr4Adv.OrdinalState = 0
						End If
						Try
							' When Ordinal is missing or zero and CoeffOrdinal is 1, IDProduct is
							' used instead. Errors here are ignored so that the row is still
							' merged.
							If Ctr4Adv.OrdinalState = 0 AndAlso tbl(i)("CoeffOrdinal") IsNot DBNull.Value AndAlso tbl(i)("IDProduct") IsNot DBNull.Value AndAlso tbl(i)("CoeffOrdinal") = 1 Then
								Ctr4Adv.OrdinalState = CInt(tbl(i)("IDProduct"))
							End If
						Catch
						End Try


						Ctr4Adv.CtrCount = 1

						' Rows merge on scheduler ID, resource and start date. For example, if an
						' entry with AdvType2 5 exists, a new row with AdvType2 5 raises CtrCount
						' from 1 to 2. A new row with AdvType2 6 only adds its flags and is then
						' appended as a separate entry.
						iFound = ContractsM.FindIndex(Function(x) x.IDPJ = Ctr4Adv.IDPJ AndAlso x.IDRisorsa = Ctr4Adv.IDRisorsa AndAlso x.DateStart = Ctr4Adv.DateStart)
						If iFound < 0 Then
							ContractsM.Add(Ctr4Adv)
						Else
							keyFound = True
							For j = iFound To ContractsM.Count - 1
								If ContractsM(j).IDPJ = Ctr4Adv.IDPJ AndAlso ContractsM(j).IDRisorsa = Ctr4Adv.IDRisorsa AndAlso ContractsM(j).DateStart = Ctr4Adv.DateStart Then
									Item = ContractsM(j)
									Item.iUserADVCategory += Ctr4Adv.iUserADVCategory
									Item.iUserADVSubCategory += Ctr4Adv.iUserADVSubCategory
									Item.iUserADVCustomer += Ctr4Adv.iUserADVCustomer
									If Item.AdvType2 = Ctr4Adv.AdvType2 Then
										Item.CtrCount += Ctr4Adv.CtrCount
										Item.OrdinalState += Ctr4Adv.OrdinalState
										keyFound = False
									End If
									' Writing Item back keeps the change whether ItemRecord is a
									' class or a structure.
									ContractsM(j) = Item
								End If
							Next
							If keyFound Then
								ContractsM.Add(Ctr4Adv)
							End If
						End If
					Catch ex As Exception
					End Try
				Next
				tbl = Nothing
				tbl = New DataRow() {}
				Database._TBL_Close(iCount)
			End If

			' A non-minimum recalculation date adds rows for the project from before that date.
			If PVTStructTime.SeekSettings.dFirstDateRecalculate.Equals(Date.MinValue) = False Then
				vbFX = True

				sSQL = "SELECT * FROM " & _Table.ContractTime & "," & _Table.ContractSchedulerDetail & "," & _Table.ContractScheduler &
					" WHERE ((ContractSchedulerDetail.IDArea IN (" & sArea & ")))"

				sSQL += " AND ContractScheduler.IDProject=" & PVTStructTime.Classification.ID
				sSQL += " AND ContractScheduler.DateStart<" & Database._Conv_DateTimeToStr(PVTStructTime.SeekSettings.dFirstDateRecalculate)

				iCount = Database._TBL_Open(sSQL)
				If iCount >= 0 Then
					tbl = Database._TBL_DataRow(iCount)
					For j = 0 To tbl.Length - 1
						Try
							_Load(ContractTimeTemp.Classification, tbl(j))
							ContractTime.Add(ContractTimeTemp.Classification)
						Catch ex As Exception
						End Try
					Next

					tbl = Nothing
					tbl = New DataRow() {}
					Database._TBL_Close(iCount)
				End If
			End If

			sSQL = "SELECT * FROM " & _Table.ContractTime & "," & _Table.ContractSchedulerDetail &
				" WHERE ((ContractSchedulerDetail.IDArea IN (" & sArea & ")))"


			If PVTStructTime.SeekSettings.SeekRange <> modEnum.EnumTimeSeekRange.OptionalPeriod Then
				sSQL += " AND ContractTime.IDAdvType=" & PVTStructTime.Classification.ID
			End If


			' This is an overlap test with both ends inclusive: the row's seek range must end on
			' or after the window start and begin on or before the window end.
			sSQL += " AND ContractTime.DataSeekEnd>=" & Database._Conv_DateTimeToStr(dteDateStart) & " AND ContractTime.DataSeekStart<=" & Database._Conv_DateTimeToStr(dteDateTo)
			iCount = Database._TBL_Open(sSQL)
			If iCount >= 0 Then
				tbl = Database._TBL_DataRow(iCount)
				For j = 0 To tbl.Length - 1
					Try
						_Load(ContractTimeTemp.Classification, tbl(j))
						AdvImpiegati.Add(ContractTimeTemp)
					Catch ex As Exception
					End Try
				Next
				tbl = Nothing
				tbl = New DataRow() {}
				Database._TBL_Close(iCount)
			End If

		End If

	End Sub

	''' <summary>
	''' If Group1 is not positive, no validity period covers DateStart, or no detail matches, NrMax
	''' and LengthMax stay -1 and both range counts stay 0.
	''' </summary>
	Private Sub CalculateTimesTotals(ByVal DateStart As DateTime, ByVal Range As ContractEntry, ByVal TimeValidity() As modStructure.S_TimesValidity, ByVal TimesDetail() As modStructure.S_TimesDetail, ByVal PeriodOverlap As List(Of ItemRecord), ByRef NrMax As Integer, ByRef LengthMax As Integer, ByRef iRangeEL1 As Integer, ByRef iRangeEL2 As Integer)

		Dim iAdvType As New List(Of Integer)
		Dim i As Integer
		Dim la As ItemRecord
		Dim iX As Integer


		iRangeEL1 = 0
		iRangeEL2 = 0


		NrMax = -1
		LengthMax = -1

		If Range.Detail.Group1 > 0 Then
			' Finds the validity period of this time slot for DateStart. A negative index means
			' there is none.
			iX = _TimesValidityGetIndex(DateStart, Range.TimeSlot.ID, TimeValidity)

			If iX >= 0 Then
				For i = 0 To TimesDetail.Count - 1
					With TimesDetail(i)
						If .IDTimes = Range.TimeSlot.ID AndAlso .Group1 = Range.Detail.Group1 AndAlso
							.IdValidity = TimeValidity(iX).ID Then
							' Takes the largest limit across matching details. For example, NrMax
							' values of 4 and 6 give 6.
							NrMax = Math.Max(NrMax, .NrMax)
							LengthMax = Math.Max(LengthMax, .LengthMax)

							If iAdvType.IndexOf(CInt(.IDAdvType)) < 0 Then iAdvType.Add(CInt(.IDAdvType))
						End If
					End With
				Next

				If iAdvType.Count > 0 Then
					For i = 0 To PeriodOverlap.Count - 1
						la = PeriodOverlap(i)
						' Only entries booked on this slot whose job type appears among the
						' matching details are counted. For example, CtrCount values of 2 and 1
						' give iRangeEL1 = 3.
						If la.IDRisorsa = Range.TimeSlot.ID AndAlso iAdvType.IndexOf(CInt(la.AdvType2)) >= 0 Then
							iRangeEL1 += la.CtrCount
							iRangeEL2 += la.OrdinalState
						End If
					Next
				End If

				iAdvType.Clear()
			End If
		End If

	End Sub

#End Region

End Class
