Imports ATVINTERFACESLib
Imports ATVInterfacesVB

Partial Public Class ATVArray
	Implements ATVPersistence

#Region " MIXED: ATVArray INTERFACE IMPLEMENTATION "
	'----------------------------------------------------------------------
	' CLASS IMPLEMENTING THE IATVArray Interface
	'----------------------------------------------------------------------

	'----------------------------------------------------------------------
	'Method: DisplayExcelGear
	'called by friends
	'for use with Excel only
	'----------------------------------------------------------------------
	Private Sub DisplayExcelGear(ByRef myCell As clsExcelCell)

		' don't let Excel update values
		mApp.EnableExcelChange = False

		Dim e, i, sz As Short, v As Object, s As String, p As Short, D As Double, Txt As String
		With myCell
			' The last two digits pick the layout. For the array case, 200 and above writes
			' across a row instead of down a column; for example, 221 gives 21 and is
			' transposed.
			Select Case .DisplayType Mod 100
				Case 11 'single cell  edit
					Select Case mCategory
						Case AtvDataType.adList 'database categories
							' Each write happens only when the cell differs, so cells that
							' already match are not touched.
							If .xlCell.StringValue <> Me.Text(CShort(.Element)) Then
								.xlCell.StringValue = Me.Text(CShort(.Element))
								' Has no affect on DataChanged
							End If
						Case AtvDataType.adVocab 'database categories
							If .xlCell.StringValue <> mApp.GetLabel(Me.szValues(CShort(.Element))) Then
								.xlCell.StringValue = mApp.GetLabel(Me.szValues(CShort(.Element)))
								' Has no affect on DataChanged
							End If
						Case Else 'all others
							If .xlCell.StringValue <> Me.szInputs(CShort(.Element)) Then
								.xlCell.StringValue = Me.szInputs(CShort(.Element))
								' Has no affect on DataChanged
							End If
					End Select

				' Only list categories are shown in this layout; other categories leave the
				' cell as it is.
				Case 13 'single cell Sel Listbox
					Select Case mCategory
						Case AtvDataType.adList 'database categories
							If .xlCell.StringValue <> Me.szInputs(CShort(.Element)) Then
								.xlCell.StringValue = Me.szInputs(CShort(.Element))
								' Has no affect on DataChanged
							End If

					End Select
				Case 21 'column array
					' array properties
					If .Element = 0 And .ElementStart > 0 And .ElementEnd > 0 And .ElementEnd > .ElementStart Then
						' display the range of elements
						Dim r, c, clip, et As Integer
						' Element clip lands on the linked cell. With ElementStart 3,
						' ElementEnd 7 and the cell at row 10, elements 3 to 7 go to rows 10
						' to 14.
						clip = .ElementStart
						et = .ElementEnd
						sz = GetNonEmptySize()
						' Never writes past the non-empty entries. With end 7 and sz 5, only
						' elements 3 to 5 are written.
						If et > sz Then et = sz 'clip to size if array is ragged

						If .DisplayType < 200 Then
							With .xlCell
								r = .Row
								c = .Column
								Select Case mCategory
									Case AtvDataType.adList
										' The loop counter is Short, so CShort raises an
										' OverflowException for bounds above 32767.
										For e = CShort(clip) To CShort(et)
											If .Sheet.Cell(r + e - clip, c).StringValue <> Me.Text(e) Then
												.Sheet.Cell(r + e - clip, c).StringValue = Me.Text(e)
											End If
										Next

									Case AtvDataType.adVocab
										For e = CShort(clip) To CShort(et)
											If .Sheet.Cell(r + e - clip, c).StringValue <> mApp.GetLabel(Me.szInputs(e)) Then
												.Sheet.Cell(r + e - clip, c).StringValue = mApp.GetLabel(Me.szInputs(e))
											End If
										Next

									Case AtvDataType.adString
										For e = CShort(clip) To CShort(et)
											' mInputs and mBuf are read at e - 1, while Text and
											' szInputs take e itself. Entries starting with a
											' tab leave their cell untouched.
											If Left(mInputs(e - 1), 1) <> vbTab Then
												If .Sheet.Cell(r + e - clip, c).StringValue <> mInputs(e - 1) Then
													.Sheet.Cell(r + e - clip, c).StringValue = mInputs(e - 1)
												End If
											End If
										Next

									Case Else
										TrimAll(sz)
										For e = CShort(clip) To CShort(et)
											If IsNum(mBuf(e - 1)) Then
												D = CDbl(mBuf(e - 1))
												If .Sheet.Cell(r + e - clip, c).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r + e - clip, c).StringValue = mBuf(e - 1)
												End If
											Else
												If .Sheet.Cell(r + e - clip, c).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r + e - clip, c).StringValue = mBuf(e - 1)
												End If
											End If
										Next
								End Select

								' we can write empty values with the .element property
								If myCell.ElementEnd > sz Then
									' Empties the cells for elements sz+1 to ElementEnd so
									' values left from a longer array disappear.
									For e = CShort(System.Math.Max(sz + 1, clip)) To CShort(myCell.ElementEnd)
										If .Sheet.Cell(r + e - clip, c).StringValue <> "" Then
											.Sheet.Cell(r + e - clip, c).StringValue = ""
										End If
									Next
								End If
							End With
						Else ' handle the transpose case
							With .xlCell
								r = .Row
								c = .Column
								Select Case mCategory
									Case AtvDataType.adList
										For e = CShort(clip) To CShort(et)
											If .Sheet.Cell(r, c + e - clip).StringValue <> Me.Text(e) Then
												.Sheet.Cell(r, c + e - clip).StringValue = Me.Text(e)
											End If
										Next

									Case AtvDataType.adVocab
										For e = CShort(clip) To CShort(et)
											If .Sheet.Cell(r, c + e - clip).StringValue <> mApp.GetLabel(Me.szInputs(e)) Then
												.Sheet.Cell(r, c + e - clip).StringValue = mApp.GetLabel(Me.szInputs(e))
											End If
										Next

									Case Else
										TrimAll(sz)
										For e = CShort(clip) To CShort(et)
											If IsNum(mBuf(e - 1)) Then
												D = CDbl(mBuf(e - 1))
												' Across a row, numeric entries are written as a
												' Double through Value, so the cell holds a number.
												' Non-numeric text goes through StringValue.
												If .Sheet.Cell(r, c + e - clip).Value <> D Then
													.Sheet.Cell(r, c + e - clip).Value = D
												End If
											Else
												If .Sheet.Cell(r, c + e - clip).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r, c + e - clip).StringValue = mBuf(e - 1)
												End If
											End If
										Next
								End Select
								' we can write empty values with the .element property
								If myCell.ElementEnd > sz Then
									For e = CShort(System.Math.Max(sz + 1, clip)) To CShort(myCell.ElementEnd)
										If .Sheet.Cell(r, c + e - clip).StringValue <> "" Then
											.Sheet.Cell(r, c + e - clip).StringValue = ""
										End If
									Next
								End If
							End With
						End If
					' Element is zero or negative here, and its absolute value is the count
					' shown last time. For example, with Element -8 and sz 5, elements 1 to 5
					' are written and elements 6 to 8 are cleared. A range with ElementStart
					' equal to ElementEnd also lands here, because the range test needs End >
					' Start.
					ElseIf .Element < 1 Then
						' clear the range of elements
						Dim r, c As Integer
						i = CShort(System.Math.Abs(.Element))
						sz = GetNonEmptySize()
						If .DisplayType < 200 Then
							With .xlCell
								r = .Row
								c = .Column
								Select Case mCategory
									Case AtvDataType.adList
										For e = 1 To sz
											If .Sheet.Cell(r + e - 1, c).StringValue <> Me.Text(e) Then
												.Sheet.Cell(r + e - 1, c).StringValue = Me.Text(e)
											End If
										Next
									Case AtvDataType.adVocab
										For e = 1 To sz
											If .Sheet.Cell(r + e - 1, c).StringValue <> mApp.GetLabel(Me.szInputs(e)) Then
												.Sheet.Cell(r + e - 1, c).StringValue = mApp.GetLabel(Me.szInputs(e))
											End If
										Next

									Case AtvDataType.adString
										For e = 1 To sz
											If Left(mInputs(e - 1), 1) <> vbTab Then
												If .Sheet.Cell(r + e - 1, c).StringValue <> mInputs(e - 1) Then
													.Sheet.Cell(r + e - 1, c).StringValue = mInputs(e - 1)
												End If
											End If
										Next
									Case Else
										TrimAll(sz)
										For e = 1 To sz
											If IsNum(mBuf(e - 1)) Then
												D = CDbl(mBuf(e - 1))
												If .Sheet.Cell(r + e - 1, c).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r + e - 1, c).StringValue = mBuf(e - 1)
												End If
											Else
												If .Sheet.Cell(r + e - 1, c).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r + e - 1, c).StringValue = mBuf(e - 1)
												End If
											End If
										Next
								End Select
								' we can write empty values with the .element property
								If i > sz Then
									For e = CShort(sz + 1) To CShort(i)
										If .Sheet.Cell(r + e - 1, c).StringValue <> "" Then
											.Sheet.Cell(r + e - 1, c).StringValue = ""
										End If
									Next
								End If
							End With
						Else ' handle the transpose case
							With .xlCell
								r = .Row
								c = .Column
								Select Case mCategory
									Case AtvDataType.adList
										For e = 1 To sz
											If .Sheet.Cell(r, c + e - 1).StringValue <> Me.Text(e) Then
												.Sheet.Cell(r, c + e - 1).StringValue = Me.Text(e)
											End If
										Next

									Case AtvDataType.adVocab
										For e = 1 To sz
											If .Sheet.Cell(r, c + e - 1).StringValue <> mApp.GetLabel(Me.szInputs(e)) Then
												.Sheet.Cell(r, c + e - 1).StringValue = mApp.GetLabel(Me.szInputs(e))
											End If
										Next

									Case Else
										TrimAll(sz)
										For e = 1 To sz
											If IsNum(mBuf(e - 1)) Then
												D = CDbl(mBuf(e - 1))
												If .Sheet.Cell(r, c + e - 1).Value <> D Then
													.Sheet.Cell(r, c + e - 1).Value = D
												End If
											Else
												If .Sheet.Cell(r, c + e - 1).StringValue <> mBuf(e - 1) Then
													.Sheet.Cell(r, c + e - 1).StringValue = mBuf(e - 1)
												End If
											End If
										Next
								End Select
								' we can write empty values with the .element property
								If i > sz Then
									For e = CShort(sz + 1) To CShort(i)
										If .Sheet.Cell(r, c + e - 1).StringValue <> "" Then
											.Sheet.Cell(r, c + e - 1).StringValue = ""
										End If
									Next
								End If
							End With
						End If

						'end of column array
						If i <> sz Then
							v = myCell.xlCell.comment
							s = v
							p = InStr(1, s, "@")
							' Keeps the comment text up to and including the first "@" and
							' appends "-" and the new size. For example, "A@-8" with sz 5
							' becomes "A@-5". With no "@", InStr gives 0 and the comment
							' becomes just "-5".
							myCell.xlCell.comment = Left(s, p) & "-" & sz
							' Stores the size as a negative Element so the next call takes the
							' Element < 1 branch and clears back from this count.
							myCell.Element = -sz
						End If
					Else 'cell array or single cell
						Select Case mCategory
							Case AtvDataType.adList 'database categories
								If .xlCell.StringValue <> Me.Text(CShort(.Element)) Then
									.xlCell.StringValue = Me.Text(CShort(.Element))
									' Has no affect on DataChanged
								End If
							Case AtvDataType.adVocab 'database categories
								If .xlCell.StringValue <> mApp.GetLabel(Me.szInputs(CShort(.Element))) Then
									.xlCell.StringValue = mApp.GetLabel(Me.szInputs(CShort(.Element)))
									' Has no affect on DataChanged
								End If
							Case Else 'all others
								' A numeric element is written as a Double; any other text is
								' written as a string.
								Txt = TrimMe(.Element)
								If IsNum(Txt) Then
									D = CDbl(Txt)
									If .xlCell.Value <> D Then
										.xlCell.Value = D
										' Has no affect on DataChanged
									End If
								Else
									If .xlCell.StringValue <> Txt Then
										.xlCell.StringValue = Txt
										' Has no affect on DataChanged
									End If
								End If
						End Select
					End If

				' For any other display type, only a physical quantity writes its unit.
				Case Else
					Select Case mCategory
						Case AtvDataType.adPQ 'must have a unit
							If .xlCell.StringValue <> mUom Then
								.xlCell.StringValue = mUom
								' Has no affect on DataChanged
							End If
					End Select
			End Select

			' Pending messages are pumped while EnableExcelChange is still False, so change
			' events raised by these writes are handled before changes are accepted again.
			System.Windows.Forms.Application.DoEvents()
			mApp.EnableExcelChange = True
		End With
	End Sub
#End Region

End Class
