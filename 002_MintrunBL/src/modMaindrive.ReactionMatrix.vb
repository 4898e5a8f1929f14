' Builds the species rows of the reaction matrix from the program input on file 1 and from the
' species databases. The first pass applies input blocks to rows already present, matched by
' species id. Ids with no row are queued and filled from the database on file 4. Then a is copied
' into B outside the id1..id2 range. Further input blocks are read, and up to eleven configured
' databases are scanned on unit 31, each new usable species becoming one or more group-6 rows with
' its stoichiometry and adjusted Gk. Last, the fixed group-3 rows are reordered, any
' irregular-sweep list is read and Gc is sized; every appended row is passed to switcher with its
' group and input type, and Nn(6) grows with each.
Option Strict Off
Option Explicit On

Partial Module modMaindrive

	Public Sub intype(ByRef id1 As Integer, ByRef id2 As Integer)

		Dim alkFactor As Single
		Dim gkShifted As Boolean
		Dim dhIn As Double
		Dim titrGasIndex As Integer
		Dim logKIn As Double
		Dim flag811 As Boolean
		Dim surfIndex As Integer
		Dim speciesId As Integer
		Dim dbSpeciesId As Integer
		Dim siteType As Integer
		Dim nComp As Integer
		Dim readingIsoDb As Boolean
		Dim inToken As Object
		Dim isoCompPos As Integer
		Dim maxGkIn As Single
		Dim isMdb As Boolean
		Dim lk2In As Single
		Dim fileNum As Integer
		Dim inText As String
		Dim inField As Object
		Dim setIndex As Integer
		Dim nLines As Integer
		Dim shmSite As Integer
		Dim dbText As String
		Dim solConField As Object
		Dim nCharges As Integer
		Dim chargeFlag As Integer
		Dim dhDb As Single
		Dim dhaIn As Single
		Dim dhbIn As Single
		Dim extraIn As Single
		Dim speciesName As String
		Dim recordCount As Integer
		Dim chargeIn As Single
		Dim headerText As String
		Dim flag816 As Boolean
		Dim coefB(8) As Single
		Dim siteIdx As Integer
		Dim stoich(12) As Single
		Dim isBi As String
		Dim hasComp127 As Boolean
		Dim hasBMatrix As Boolean
		Dim logT1 As Double
		Dim logT2 As Double
		Dim logT3 As Double
		Dim logTSum As Double
		Dim concIn(100) As Single
		Dim totConc As Double
		Dim dhList(100) As Single
		Dim nameList(200) As String
		Dim logKList(200) As Double
		Dim lk2List(200) As Single
		Dim titrIsGas As Boolean
		Dim logKInList(100) As Single
		Dim dentate As Integer
		Dim row As Integer
		Dim nRows As Integer
		Dim compIdsB(8) As Integer
		Dim compCopy As Integer
		Dim compIds(12) As Integer
		Dim compId As Integer
		Dim isoPos As Integer
		Dim found(100) As Integer
		Dim total As Integer
		Dim nCompB As Integer
		Dim isoDbOpened As Boolean
		Dim rowCopy As Integer
		Dim typeList(100) As Integer
		Dim k As Integer
		Dim col1 As Integer
		Dim col2 As Integer
		Dim col3 As Integer
		Dim pos As Integer
		Dim groupNo As Integer
		Dim endReached As Boolean
		Dim inType As Integer
		Dim kk As Integer
		Dim isMono As String
		Dim corr As Double
		Dim lineNo As Integer
		Dim hsId As Integer
		Dim hsId1 As Integer
		Dim nRead As Integer
		Dim fixedIds(100) As Integer
		Dim nCopies As Integer
		Dim copyNo As Integer
		Dim skipIso As Boolean
		Dim dbNo As Integer
		Dim readDb As Boolean = False
		Dim isTri As String

		'
		' input matrix from data base or program input
		'
		pos = 0
		' Clears the per-run gas, humic-oxide and fixed-id state, since later steps count up from
		' zero (Gascount, SHM_Humoxcomplex) and index fixedIds by input line.
		SHM_Humoxcomplex = 0
		Array.Clear(SHM_Idyh, 0, SHM_Idyh.Length)
		Array.Clear(fixedIds, 0, fixedIds.Length)
		isoDbOpened = False
		Array.Clear(Gaspress, 0, Gaspress.Length)
		Array.Clear(Gasp_id, 0, Gasp_id.Length)
		Gascount = 0
		titrIsGas = False
		' Rows are grouped in order: group g holds the Nn(g) rows after those of groups 1..g-1, so
		' the sum is the current last row.
		nRows = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		If Idom < 1 Or Idom > 4 Then
			' B gets 4000 spare rows outside Idom 1..4 (as inputt gives it for Idom 1..4) so that
			' rows appended by the database pass, up to the 4000-row limit, stay in range.
			ReDim B(nRows + 4000, Nnn + 2)
		End If

		' First pass over the input: each block is a type code and a line count, and an empty
		' token ends the pass; types above 6 stop the run with error 5.
		Do
			Input(1, inToken)
			If Len(inToken) = 0 Then
				Exit Do
			End If
			inType = CInt(inToken)
			Input(1, nLines)
			If inType > 6 Then
				Ierr = 5
				Erreur()
				Exit Sub
			End If
			' With mAddHA in domain 5, type-6 blocks get two extra lines that are made up below
			' rather than read from the file.
			If inType = 6 And mAddHA And Idom = 5 Then
				nLines += 2
			End If
			For lineNo = 1 To nLines
				totConc = 0
				' Type 4 lines carry a total and a trailing text; with mIsolidoption 1 the total
				' is divided by mLsratio, so 0.01 with a ratio of 10 gives 0.001.
				If inType = 4 Then
					Input(1, speciesId)
					Input(1, logKIn)
					Input(1, dhIn)
					Input(1, totConc)
					Input(1, inText)
					If mIsolidoption = 1 Then
						totConc /= mLsratio
					End If
				Else
					If inType = 6 And mAddHA And Idom = 5 And lineNo > nLines - 1.5 Then
						If lineNo = nLines - 1 Then
							speciesId = 1203
							logKIn = 0
							dhIn = 0
							inField = "/PSIo(7)"
						ElseIf lineNo = nLines Then
							speciesId = 1205
							logKIn = 0
							dhIn = 0
							inField = "/PSId(7)"
						End If
					Else
						Input(1, speciesId)
						Input(1, logKIn)
						Input(1, dhIn)
						Input(1, inField)
						' And binds tighter than Or, so in type-6 blocks with SHM_Bulk 2 the ids
						' 1903 and 1905 are always dropped, but 2003 and 2005 only when
						' SHM_HFAtype(9) is not "Other".
						If inType = 6 And SHM_Bulk = 2 And (speciesId = 1903 Or speciesId = 1905 Or speciesId = 2003 And SHM_HFAtype(9) <> "Other" Or speciesId = 2005 And SHM_HFAtype(9) <> "Other") Then
							Continue For
						End If
					End If
					' For types 3 and 5 a numeric fourth field is a gas value. It is stored with
					' the id text that follows and subtracted from logKIn, so logKIn 0 with value
					' -3.5 becomes 3.5. For the titrated species its Gaspress index is kept for
					' the sweep start.
					If (inType = 3 Or inType = 5) And VarType(inField) <> VariantType.String Then
						Gascount += 1
						Gaspress(Gascount) = CDbl(inField)
						Input(1, inText)
						Gasp_id(Gascount) = inText
						logKIn -= Gaspress(Gascount)
						If speciesId = mIdxtitr(1) Then
							titrIsGas = True
							titrGasIndex = Gascount
						End If
					End If
					' Species 1 and 330 set Systempe and Systemph to logKIn and raise their fixed
					' flags.
					If speciesId = 1 Then
						Fxdpe = "y"
						Systempe = logKIn
					End If
					If speciesId = 330 Then
						Fxdph = "y"
						Systemph = logKIn
					End If
					' fixedIds records type-3 ids by line number, the order used to reorder group
					' 3 after the database pass.
					If inType = 3 Then
						fixedIds(lineNo) = speciesId
					End If
				End If
				' An activity sweep on the titrated type-3 species starts from its input logK,
				' plus its gas value when it was given as a gas.
				If inType = 3 And mIsweep = 1 AndAlso mSweep = "ACTIVITY" AndAlso speciesId = mIdxtitr(1) Then
					mStartval = logKIn
					If titrIsGas Then
						mStartval2 = Gaspress(titrGasIndex)
					Else
						mStartval2 = 0
					End If
				End If
				' Searches every group for a row with this id, skipping groups with Nn(g) 0. With
				' Nn = 2, 3, 0, ... group 1 spans rows 1..2 and group 2 spans rows 3..5.
				total = 0
				For groupNo = 1 To 6
					If Nn(groupNo) <> 0 Then
						nRows = total + 1
						total += Nn(groupNo)
						For row = nRows To total
							If Idy(row) = speciesId Then
								' For the titrated gas or a row with Aqflag 0, a nonzero logKIn
								' replaces Gk. Otherwise logKIn is added to Gk and stored in
								' Aqflag. In an activity sweep on this species the sum also
								' becomes mStartval and is added even when zero.
								If titrIsGas And speciesId = mIdxtitr(1) Or Aqflag(row) = 0 Then
									If Math.Abs(logKIn) > D0min Then
										Gk(row) = logKIn
									End If
								ElseIf mIsweep = 1 And mIdxtitr(1) = speciesId And mSweep = "ACTIVITY" Then
									mStartval = Gk(row) + logKIn
									Gk(row) = Gk(row) + logKIn
									Aqflag(row) = logKIn
								Else
									If Math.Abs(logKIn) > D0min Then
										Gk(row) = Gk(row) + logKIn
									End If
									Aqflag(row) = logKIn
								End If
								' A dh or total within D0min of zero keeps the row's current
								' value, so an input line can change logK alone.
								If Math.Abs(dhIn) > D0min Then
									Dh(row) = dhIn
								End If
								If Math.Abs(totConc) > D0min Then
									C(row) = totConc
								End If
								' dupcmp runs only for type-3 ids above 2 that are at most 1299 or
								' lie in 1601..2299.
								If (speciesId <= 1299 Or speciesId >= 1601 And speciesId <= 2299) And speciesId > 2 And inType = 3 Then
									compCopy = speciesId
									dupcmp(row, compCopy)
								End If
								' Once updated, the row goes to switcher with its group and this
								' block's type, and the jump skips the queueing below.
								rowCopy = row
								switcher(rowCopy, groupNo, inType)
								GoTo NextLine
							End If
						Next row
					End If
				Next groupNo
				' Ids not yet in the matrix are queued with their input values and type, with
				' found set to 0, for the file-4 lookup.
				pos += 1
				dhList(pos) = dhIn
				Idydum(pos) = speciesId
				logKInList(pos) = logKIn
				concIn(pos) = totConc
				typeList(pos) = inType
				found(pos) = 0
NextLine:
			Next lineNo
		Loop

		' Looks up the queued ids in the file-4 database, read from its start; skipped when every
		' input id matched a row.
		total = pos
		If total <> 0 Then
			Kount = 0
			Seek(4, 1)
			Do
				' Each record holds id, name, dh, logK, two further values, charge, dha, dhb,
				' alkalinity factor and a component count. Then come coefficient and component
				' pairs and three trailing fields.
				Input(4, dbSpeciesId)
				Input(4, speciesName)
				Input(4, dhDb)
				Input(4, logKIn)
				Input(4, maxGkIn)
				Input(4, lk2In)
				Input(4, chargeIn)
				Input(4, dhaIn)
				Input(4, dhbIn)
				Input(4, alkFactor)
				Input(4, nComp)
				For k = 1 To nComp
					Input(4, stoich(k))
					Input(4, compIds(k))
				Next k
				Input(4, extraIn)
				Input(4, dbText)
				Input(4, dbText)
				' A zero id marks the end of the database; reaching it while any queued id is
				' still unfound stops the run with error 3.
				If dbSpeciesId = 0 Then
					For k = 1 To total
						If found(k) <> 1 Then
							Ierr = 3
							Erreur()
							Exit Sub
						End If
					Next k
				End If
				For row = 1 To total
					If dbSpeciesId = Idydum(row) Then
						' A record naming any component for which iadxx leaves Iadx at 0 counts as
						' found but adds no row.
						For kk = 1 To nComp
							iadxx(compIds(kk))
							If Iadx = 0 Then
								found(row) = 1
								GoTo Counted
							End If
						Next kk
						' A usable record becomes a new row after all current rows and is counted
						' into Nn(6). Input values take priority when nonzero, else the record's
						' values are used: input logK 0 with record logK 4.2 gives Gk 4.2.
						nRows = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1
						Idy(nRows) = dbSpeciesId
						Gk(nRows) = logKInList(row)
						If Math.Abs(Gk(nRows)) <= D0min Then
							Gk(nRows) = logKIn
						End If
						Gk_Orig(nRows) = Gk(nRows)
						Dha(nRows) = dhaIn
						Dhb(nRows) = dhbIn
						Spcz(nRows) = chargeIn
						Dh(nRows) = dhList(row)
						If Math.Abs(Dh(nRows)) <= D0min Then
							Dh(nRows) = dhDb
						End If
						If concIn(row) > D0min Then
							C(nRows) = concIn(row)
						End If
						Namn(nRows) = speciesName
						Alkfct(nRows) = alkFactor
						' Each coefficient goes into the column of a that iadxx gives for its
						' component.
						For kk = 1 To nComp
							iadxx(compIds(kk))
							a(nRows, Iadx) = stoich(kk)
						Next kk
						found(row) = 1
						Nn(6) = Nn(6) + 1
						groupNo = 6
						inType = typeList(row)
						switcher(nRows, groupNo, inType)
						GoTo Counted
					End If
				Next row
				' Records matching no queued id are not counted. Kount reaches total once every
				' queued id has met its record, which ends the scan; with two queued ids it stops
				' at the second matching record.
				Continue Do
Counted:
				Kount += 1
				If Kount = total Then
					Exit Do
				End If
			Loop
			Seek(4, 1)
		End If

		nRows = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		' Gives a 4000 rows, the cap the database pass enforces, and at least Nnn+2 columns,
		' keeping its entries.
		ReDim Preserve a(4000, Math.Max(UBound(a, 2), Nnn + 2))
		' Rows whose Idy lies in id1..id2 have their a entries zeroed and are not copied; every
		' other row copies its a entries into B.
		For row = 1 To nRows
			For k = 1 To Nnn
				If Idy(row) >= id1 And Idy(row) <= id2 Then
					a(row, k) = 0
				Else
					B(row, k) = a(row, k)
				End If
			Next k
		Next row
		Kount = 0
		endReached = False

		' Second pass: more input blocks, then the database scan. A string token starts one
		' database-only pass with type 2, unless mAdabase 1 to 4, mAdabase 6 and Isodatabase are
		' all empty. endReached then makes the next round supply "END" and leave the loop.
		Do
NextBlock:
			If Not endReached Then
				Input(1, inToken)
			Else
				inToken = "END"
			End If
			dbNo = 0
			nRead = 0
			nLines = 0
			If TypeOf inToken Is String Then
				If Len(mAdabase(1)) = 0 And Len(mAdabase(2)) = 0 And Len(mAdabase(3)) = 0 And Len(mAdabase(4)) = 0 And Len(mAdabase(6)) = 0 And Len(Isodatabase) = 0 Or endReached Then
					Exit Do
				End If
				inType = 2
				endReached = True
				readDb = True
			Else
				inType = CInt(inToken)
				If inType > 6 Then
					Ierr = 5
					Erreur()
					Exit Sub
				End If
				Input(1, nLines)
			End If

			Do
				' In a block with lines, the first round reads those nLines from file 1. Every
				' later round moves to the next named database and reads up to 200 records from
				' unit 31.
				If dbNo = 0 And nLines > 0 And nRead = 0 Then
					nRead = nLines
					fileNum = 1
				Else
					If fileNum = 31 Then
						FileClose(31)
					End If
					' Advances dbNo past empty slots. An empty slot opens the isotherm file
					' instead when Isodatabase is named and dbNo is 8 to 11, and only once per run
					' through isoDbOpened. dbNo 12 ends the scan and returns to the next input
					' block.
					Do
						dbNo += 1
						recordCount = 0
						readingIsoDb = False
						If dbNo = 12 Then
							GoTo NextBlock
						End If
						If Len(mAdabase(dbNo)) = 0 Then
							If Len(Isodatabase) = 0 Then
								Continue Do
							End If
							If dbNo < 7.5 Then
								Continue Do
							End If
						End If
						' 200 is the most records one database pass reads, matching the size of
						' the suspension lists below.
						nRead = 200
						If Len(mAdabase(dbNo)) = 0 Then
							If isoDbOpened Then
								Continue Do
							End If
							FileOpen(31, Isodatabase, OpenMode.Input)
							isoDbOpened = True
							readingIsoDb = True
							' For the listed one-site isotherm models the component checked
							' against Iso_elid is the first, else the second. Two header lines
							' precede Iso_Nunit and Isooption, and the jump skips the database
							' header handling.
							If Isomodeltype = "Linear Kd" Or Isomodeltype = "Freundlich" Or Isomodeltype = "Extended Freundlich" Or Isomodeltype = "Ext Freundlich, Sauvé" Or Isomodeltype = "Temkin" Then
								isoCompPos = 1
							Else
								isoCompPos = 2
							End If
							Input(31, headerText)
							Input(31, headerText)
							Input(31, Iso_Nunit)
							Input(31, Isooption)
							GoTo SetFile
						End If
						Exit Do
					Loop
					' Dbnamecheck can leave the name as "no", which stops the run with error 14.
					Dbnamecheck(mAdabase(dbNo), 0)
					If mAdabase(dbNo) = "no" Then
						Ierr = 14
						Erreur()
						Exit Sub
					End If
					' The file suffix selects the mdb id remapping applied to each record below.
					If Right(mAdabase(dbNo), 3) = "mdb" Or Right(mAdabase(dbNo), 3) = "MDB" Then
						isMdb = True
					Else
						isMdb = False
					End If
					FileClose(31)
					FileOpen(31, mAdabase(dbNo), OpenMode.Input)
					' A vdb file starts with a header and an optional Surface line that sets
					' SC_Multopt for this database. Then comes a count of reference charges, each
					' passed to SC_chargecorrection; the flag after each charge from the second on
					' is read only with SC_Multopt.
					If Right(mAdabase(dbNo), 3) = "vdb" Or Right(mAdabase(dbNo), 3) = "VDB" Then
						Input(31, headerText)
						If Left(headerText, 7) = "Surface" Then
							Input(31, headerText)
							SC_Multopt(dbNo) = True
						End If
						Input(31, headerText)
						Input(31, nCharges)
						For k = 1 To nCharges
							Input(31, headerText)
							Input(31, SC_Refcharge(k, dbNo))
							If k >= 2 And SC_Multopt(dbNo) Then
								Input(31, chargeFlag)
							End If
							SC_chargecorrection(k, dbNo)
						Next k
					End If
					' In domain 6, databases 6 and up carry one more header field before the
					' records.
					If Idom = 6 And dbNo >= 6 Then
						Input(31, solConField)
					End If
SetFile:
					fileNum = 31
				End If

				For lineNo = 1 To nRead
					' Per-record flags start cleared so nothing carries over from the previous
					' record; nCopies stays 1 unless the site rules below raise it.
					skipIso = False
					isMono = "n"
					isBi = "n"
					isTri = "n"
					nCopies = 1
					dentate = 0
					hasBMatrix = False
					nCompB = 0
					hasComp127 = False
					Input(fileNum, speciesId)
					Input(fileNum, speciesName)
					Input(fileNum, dhDb)
					Input(fileNum, logKIn)
					Input(fileNum, maxGkIn)
					Input(fileNum, lk2In)
					Input(fileNum, chargeIn)
					Input(fileNum, dhaIn)
					Input(fileNum, dhbIn)
					Input(fileNum, extraIn)
					Input(fileNum, alkFactor)
					Input(fileNum, nComp)
					' A zero id ends this source; Continue Do goes back to the enclosing loop,
					' which opens the next database.
					If speciesId = 0 Then
						Continue Do
					End If
					' mdb ids are shifted into other ranges: 11020005 becomes 17020005 and 8120005
					' becomes 16110005. Between the 811 and 816 families, whichever appears first
					' takes the lower offset (16120005) and the other the higher (16130005). The
					' same flags map components 811 and 816 to 1612 or 1613.
					If isMdb Then
						If speciesId > 11020000 And speciesId < 11999999 Then
							speciesId += 6000000
						End If
						If speciesId > 8120000 And speciesId < 8129999 Then
							speciesId += 7990000
						End If
						If speciesId > 8110000 And speciesId < 8119999 Then
							If Not flag811 And Not flag816 Then
								flag811 = True
							End If
							If flag811 Then
								speciesId += 8010000
							Else
								speciesId += 8020000
							End If
						ElseIf speciesId > 8160000 And speciesId < 8169999 Then
							If Not flag811 And Not flag816 Then
								flag816 = True
							End If
							If flag816 Then
								speciesId += 7960000
							Else
								speciesId += 7970000
							End If
						End If
					End If
					' A component count above 100 signals a separate B list after the components:
					' 103 means three components plus that list.
					If nComp > 100 Then
						hasBMatrix = True
						nComp -= 100
					End If
					For k = 1 To nComp
						Input(fileNum, stoich(k))
						Input(fileNum, compIds(k))
						' Components are remapped to match: 812 becomes 1611, 813..815 become
						' 1601..1603, and 1102..1105 become 1702..1705.
						If isMdb Then
							If compIds(k) = 812 Then
								compIds(k) = 1611
							End If
							If compIds(k) >= 813 And compIds(k) <= 815 Then
								compIds(k) = compIds(k) + 788
							End If
							If compIds(k) >= 1102 And compIds(k) <= 1105 Then
								compIds(k) = compIds(k) + 600
							End If
							If compIds(k) = 811 And flag811 Then
								compIds(k) = 1612
							End If
							If compIds(k) = 811 And Not flag811 Then
								compIds(k) = 1613
							End If
							If compIds(k) = 816 And flag816 Then
								compIds(k) = 1612
							End If
							If compIds(k) = 816 And Not flag816 Then
								compIds(k) = 1613
							End If
						End If
						' For the isotherm file, a record whose checked component is not in
						' Iso_elid is skipped; the For leaves row at Iso_elcount+1 when nothing
						' matches.
						If k = isoCompPos And readingIsoDb Then
							For row = 1 To Iso_elcount
								If Iso_elid(row) = compIds(k) Then
									Exit For
								End If
							Next row
							If row > Iso_elcount Then
								skipIso = True
							End If
						End If
						If compIds(k) = 127 Then
							hasComp127 = True
						End If
					Next k
					If hasBMatrix Then
						Input(fileNum, nCompB)
						For k = 1 To nCompB
							Input(fileNum, coefB(k))
							Input(fileNum, compIdsB(k))
						Next k
					End If
					If Not skipIso Then
						recordCount += 1
						' With SC_FhHioption, a record whose first component is in this database's
						' mExpComp list gets SC_Numtoadd(dbNo)+1 copies, except names containing
						' =cSO or =eSO.
						If SC_FhHioption Then
							If InStr(speciesName, "=cSO") > 0 Or InStr(speciesName, "=eSO") > 0 Then
								nCopies = 1
							Else
								nCopies = 1
								For k = 1 To mNoExpComp(dbNo)
									If mExpComp(k, dbNo) = compIds(1) Then
										nCopies = SC_Numtoadd(dbNo) + 1
									End If
								Next k
							End If
						End If
						If dbNo > 0 And Not readingIsoDb Then
							SC_Correctnumbers(speciesId, nComp, dbNo, compIds)
						End If
						' A first component of 1702, 1802 .. 2202 or 1701 .. 2201 gives its
						' coefficient as the dentate count and looks up id+9 or id+80 instead
						' (1702 gives 1711, 1701 gives 1781). Any component with Iadx 0 skips the
						' record.
						For k = 1 To nComp
							If k = 1 And (compIds(k) = 1702 Or compIds(k) = 1802 Or compIds(k) = 1902 Or compIds(k) = 2002 Or compIds(k) = 2102 Or compIds(k) = 2202) Then
								dentate = CInt(stoich(k))
								compId = compIds(k) + 9
							ElseIf k = 1 And (compIds(k) = 1701 Or compIds(k) = 1801 Or compIds(k) = 1901 Or compIds(k) = 2001 Or compIds(k) = 2101 Or compIds(k) = 2201) Then
								dentate = CInt(stoich(k))
								compId = compIds(k) + 80
							Else
								compId = compIds(k)
							End If
							If k = 1 And Idom = 6 And dbNo >= 6 And SC_Solcon(dbNo) < 5.0E-15 Then
								compId += 2
							End If
							iadxx(compId)
							If Iadx = 0 Then
								GoTo NextRecord
							End If
						Next k
						' In domain 5, r from 6 to 11 pairs with ids r*100+1101 and r*100+1102, so
						' 1701/1702 for r 6 through 2201/2202 for r 11. A matching first component
						' scales the coefficients of 1703 and 1705 (for r 6) by
						' SHM_Gelfraction(r). setIndex is the last mComno position equal to the
						' second component, 1 if there is none, 0 for 330.
						If Idom = 5 Then
							For row = 6 To 11
								hsId = row * 100 + 1102
								hsId1 = row * 100 + 1101
								If compIds(1) = hsId Or compIds(1) = hsId1 Then
									For k = 2 To nComp
										If compIds(k) = hsId + 1 Or compIds(k) = hsId + 3 Then
											stoich(k) = SHM_Gelfraction(row) * stoich(k)
										End If
									Next k
									If compIds(2) <> 330 Then
										setIndex = 1
										For pos = 2 To mNumsetsi
											If compIds(2) = mComno(pos) Then
												setIndex = pos
											End If
										Next pos
									Else
										setIndex = 0
									End If
								End If
							Next row
						End If
						If dentate >= 1 Then
							mLk2 = lk2In
						End If
						' Monodentate: siteType is SHM_Nosites at index (id-2)/100-11, which is 6
						' for 1702. Copies are siteType×SHM_Hetsitei when 330 is second, else
						' SHM_Hetsitei×mMonos(setIndex). A 1701-type first component keeps its id
						' as siteType and gets SHM_Hetsitei copies.
						If dentate = 1 Then
							isMono = "y"
							siteType = 8
							If compIds(1) = 1702 Or compIds(1) = 1701 Or compIds(1) = 1802 Or compIds(1) = 1801 Or compIds(1) = 1902 Or compIds(1) = 1901 Or compIds(1) = 2002 Or compIds(1) = 2001 Or compIds(1) = 2102 Or compIds(1) = 2101 Or compIds(1) = 2202 Or compIds(1) = 2201 Then
								hsId = CInt((compIds(1) - 2) / 100 - 11)
								siteType = SHM_Nosites(hsId)
								If compIds(2) = 330 Then
									nCopies = siteType * SHM_Hetsitei
								Else
									nCopies = SHM_Hetsitei * mMonos(setIndex)
								End If
								If compIds(1) = 1701 Or compIds(1) = 1801 Or compIds(1) = 1901 Or compIds(1) = 2001 Or compIds(1) = 2101 Or compIds(1) = 2201 Then
									siteType = compIds(1)
									nCopies = SHM_Hetsitei
								End If
							End If
						ElseIf dentate = 2 Or dentate = 4 Then
							siteType = 8
							isBi = "y"
							If compIds(1) = 1702 Or compIds(1) = 1701 Or compIds(1) = 1802 Or compIds(1) = 1801 Or compIds(1) = 1902 Or compIds(1) = 1901 Or compIds(1) = 2002 Or compIds(1) = 2001 Or compIds(1) = 2102 Or compIds(1) = 2101 Or compIds(1) = 2202 Or compIds(1) = 2201 Then
								nCopies = SHM_Hetsitei * mBinos(setIndex)
								If Right(speciesName, 5) = "(cat)" Then
									nCopies = SHM_Hetsitei * 6
								End If
								If compIds(1) = 1701 Or compIds(1) = 1801 Or compIds(1) = 1901 Or compIds(1) = 2001 Or compIds(1) = 2101 Or compIds(1) = 2201 Then
									nCopies = SHM_Hetsitei
									siteType = compIds(1)
								End If
							End If
						ElseIf dentate = 3 Then
							siteType = 8
							isTri = "y"
							If compIds(1) = 1702 Or compIds(1) = 1802 Or compIds(1) = 1902 Or compIds(1) = 2002 Or compIds(1) = 2102 Or compIds(1) = 2202 Then
								nCopies = SHM_Hetsitei * mTrinos(setIndex)
							ElseIf compIds(1) = 1701 Or compIds(1) = 1801 Or compIds(1) = 1901 Or compIds(1) = 2001 Or compIds(1) = 2101 Or compIds(1) = 2201 Then
								nCopies = SHM_Hetsitei
								siteType = compIds(1)
							End If
						End If
						' A first component in 1611..1698 paired with a 1702-type site goes to
						' SHM_HSsiteident when column 1711 or 1811 exists, and SHM_Component1
						' records that first component.
						If compIds(1) > 1610 And compIds(1) < 1699 And (compIds(2) = 1702 Or compIds(2) = 1802 Or compIds(2) = 1902 Or compIds(2) = 2002 Or compIds(2) = 2102 Or compIds(2) = 2202) Then
							iadxx(1711)
							siteIdx = Iadx
							iadxx(1811)
							If siteIdx <> 0 Or Iadx <> 0 Then
								SHM_HSsiteident(isBi, isMono, nCopies, stoich)
								SHM_Humoxcomplex += 1
								SHM_Component1(SHM_Humoxcomplex) = compIds(1)
							End If
						End If
						' In suspension mode, database 6 stores log K by record position. Database
						' 7 then blends each same-named species by the FA and HA fractions. The lists
						' hold the 200 records a database pass reads.
						If Idom = 5 And SHM_Mode = "Suspension" And (compIds(1) = 1702 Or compIds(1) = 1802 Or compIds(1) = 1701 Or compIds(1) = 1801) Then
							If dbNo = 6 Then
								logKList(recordCount) = logKIn
								nameList(recordCount) = speciesName
								lk2List(recordCount) = mLk2
							ElseIf dbNo = 7 Then
								' Matching is by name over all 200 slots; fractions 0.4 and 0.6
								' with log K 3 and 5 give 0.4×3 + 0.6×5 = 4.2.
								For kk = 1 To 200
									If speciesName = nameList(kk) Then
										logKIn = mfFAinSolidHS * logKList(kk) + mfHAinSolidHS * logKIn
										mLk2 = mfFAinSolidHS * lk2List(kk) + mfHAinSolidHS * mLk2
									End If
								Next kk
							End If
						End If
						' A species id that is already present is skipped, unless NICA_Susp is
						' set, in which case the same id may be loaded again.
						total = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
						For kk = 1 To total
							If NICA_Susp Then
								Exit For
							End If
							If Idy(kk) = speciesId Then
								GoTo NextRecord
							End If
						Next kk
						For copyNo = 1 To nCopies
							row = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1
							' A row 4001 would pass the 4000-row limit, so the run stops with
							' error 2.
							If row > 4000 Then
								Ierr = 2
								Erreur()
								Exit Sub
							End If
							Idy(row) = speciesId
							Gk(row) = logKIn
							Dha(row) = dhaIn
							If SC_Multopt(dbNo) Then
								Maxgk(row) = maxGkIn
							End If
							' With component 127 the dhb field acts as a flag: 1 sets Aqflag2 to 2
							' and any other value sets 0, and Dhb is left unset.
							If hasComp127 Then
								If dhbIn = 1 Then
									Aqflag2(row) = 2
								Else
									Aqflag2(row) = 0
								End If
							Else
								Dhb(row) = dhbIn
							End If
							Spcz(row) = chargeIn
							Dh(row) = dhDb
							' The Iso_ arrays grow to row+20, keeping their entries. Iso_id1 is
							' the component at isoPos and Iso_logk the row's Gk. Freundlich types
							' take the exponent from the coefficient and other models from lk2In.
							' A following component id below 1000 becomes the second one.
							If Isomodeltype = "Langmuir-Freundlich" Or Isomodeltype = "NICA" Or Isomodeltype = "Temkin" Or Isooption = "Total dissolved" Or Isooption = "Activity" Or Idom = 6 And compIds(1) >= 1341 And compIds(1) <= 1364 Then
								ReDim Preserve Iso_id1(row + 20)
								ReDim Preserve Iso_ncomp(row + 20)
								ReDim Preserve Iso_logk(row + 20)
								ReDim Preserve Iso_Expm(row + 20)
								ReDim Preserve Iso_id2(row + 20)
								Iso_Expm(row) = lk2In
								mCalledfromintype = True
								Iso_ncomp(row) = 1
								If Isomodeltype = "Temkin" Or Isomodeltype = "Linear Kd" Or Isomodeltype = "Freundlich" Or Isomodeltype = "Extended Freundlich" Or Isomodeltype = "Ext Freundlich, Sauvé" Then
									isoPos = 1
								Else
									isoPos = 2
								End If
								Iso_id1(row) = compIds(isoPos)
								Iso_logk(row) = Gk(row)
								If Isomodeltype = "Freundlich" Or Isomodeltype = "Extended Freundlich" Or Isomodeltype = "Ext Freundlich, Sauvé" Then
									Iso_Expm(row) = stoich(isoPos)
								End If
								If nComp >= isoPos + 1 And compIds(isoPos + 1) < 1000 Then
									Iso_id2(row) = compIds(isoPos + 1)
									Iso_ncomp(row) = 2
								End If
							End If
							' NICA rows get Dh 0, and their dh field supplies Iso_p(1) or Iso_p(2)
							' for first components 1321 and 1322.
							If Isomodeltype = "NICA" Then
								Dh(row) = 0
								Maxgk(row) = maxGkIn
								If compIds(1) = 1321 Then
									Iso_p(1) = dhDb
								End If
								If compIds(1) = 1322 Then
									Iso_p(2) = dhDb
								End If
							End If
							Namn(row) = speciesName
							' Domains 5 and 6 tag names with the database number and state, e.g.
							' "HA(7)(aq)".
							If Idom = 5 Or Idom = 6 Then
								Namn(row) = Namn(row) & "(" & CStr(dbNo) & ")"
								If SHM_HFAstate(dbNo) = "Dissolved" Then
									Namn(row) = Namn(row) & "(aq)"
								End If
								If SHM_HFAstate(dbNo) = "Solid" Then
									Namn(row) = Namn(row) & "(s)"
								End If
							End If
							Alkfct(row) = alkFactor
							If isMono = "y" Then
								SHM_Monodentate(logKIn, row, speciesId, setIndex, copyNo, siteType, shmSite, compIds)
							End If
							If isBi = "y" Then
								SHM_Bidentate(logKIn, row, speciesId, nComp, setIndex, copyNo, shmSite, stoich, compIds, dentate, siteType)
							End If
							If isTri = "y" Then
								SHM_Tridentate(logKIn, row, speciesId, nComp, setIndex, copyNo, shmSite, stoich, compIds)
							End If
							' compIds(1) is changed in place, so each copy sees the previous
							' copy's value. Copy 2, or any =cSO name, turns 1611 into 1615 with
							' id+40000. Copy 3 then meets 1615 and makes 1616 with id+50000, the
							' same result as copy 3 of an unchanged 1611.
							If SC_FhHioption Then
								If InStr(speciesName, "=cSO") > 0 Or copyNo = 2 Then
									If compIds(1) = 1611 Or compIds(1) = 1631 Or compIds(1) = 1651 Or compIds(1) = 1671 Or compIds(1) = 1691 Then
										compIds(1) = compIds(1) + 4
										Idy(row) = speciesId + 40000
									ElseIf compIds(1) = 1612 Or compIds(1) = 1632 Or compIds(1) = 1652 Or compIds(1) = 1672 Or compIds(1) = 1692 Then
										compIds(1) = compIds(1) + 5
										Idy(row) = speciesId + 50000
									ElseIf compIds(1) = 1613 Or compIds(1) = 1633 Or compIds(1) = 1653 Or compIds(1) = 1673 Or compIds(1) = 1693 Then
										compIds(1) = compIds(1) + 6
										Idy(row) = speciesId + 60000
									End If
								ElseIf copyNo = 3 Then
									If compIds(1) = 1611 Or compIds(1) = 1631 Or compIds(1) = 1651 Or compIds(1) = 1671 Or compIds(1) = 1691 Then
										compIds(1) = compIds(1) + 5
										Idy(row) = speciesId + 50000
									ElseIf compIds(1) = 1612 Or compIds(1) = 1632 Or compIds(1) = 1652 Or compIds(1) = 1672 Or compIds(1) = 1692 Then
										compIds(1) = compIds(1) + 6
										Idy(row) = speciesId + 60000
									ElseIf compIds(1) = 1613 Or compIds(1) = 1633 Or compIds(1) = 1653 Or compIds(1) = 1673 Or compIds(1) = 1693 Then
										compIds(1) = compIds(1) + 7
										Idy(row) = speciesId + 70000
									ElseIf compIds(1) = 1615 Or compIds(1) = 1635 Or compIds(1) = 1655 Or compIds(1) = 1675 Or compIds(1) = 1695 Then
										compIds(1) = compIds(1) + 1
										Idy(row) = speciesId + 50000
									ElseIf compIds(1) = 1617 Or compIds(1) = 1637 Or compIds(1) = 1657 Or compIds(1) = 1677 Or compIds(1) = 1697 Then
										compIds(1) = compIds(1) + 1
										Idy(row) = speciesId + 60000
									ElseIf compIds(1) = 1619 Or compIds(1) = 1639 Or compIds(1) = 1659 Or compIds(1) = 1679 Or compIds(1) = 1699 Then
										compIds(1) = compIds(1) + 1
										Idy(row) = speciesId + 70000
									End If
								End If
							End If
							If isMono = "ys" Or isBi = "ys" Then
								If isMono = "ys" Then
									SHM_Monosurf(surfIndex, row, speciesId, setIndex, copyNo, shmSite, compIds)
								Else
									SHM_Bisurf(surfIndex, row, speciesId, nComp, setIndex, copyNo, shmSite, stoich, compIds)
								End If
								SHM_Idyh(SHM_Humoxcomplex, shmSite, surfIndex) = Idy(row)
								SHM_Comp2(SHM_Humoxcomplex, shmSite, surfIndex) = compIds(2)
							End If
							' Kount counts the rows added in this pass, and Idydum keeps their
							' final ids.
							Kount += 1
							Idydum(Kount) = Idy(row)
							SC_Surf2 = 0
							For k = 1 To nComp
								' SC_Surf2 is 1 when the second component falls in 1611..1620,
								' 1631..1640, 1651..1660, 1671..1680 or 1691..1699.
								If compIds(2) >= 1611 And compIds(2) <= 1620 Or compIds(2) >= 1631 And compIds(2) <= 1640 Or compIds(2) >= 1651 And compIds(2) <= 1660 Or compIds(2) >= 1671 And compIds(2) <= 1680 Or compIds(2) >= 1691 And compIds(2) <= 1699 Then
									SC_Surf2 = 1
								End If
								iadxx(compIds(k))
								col1 = Iadx
								a(row, col1) = stoich(k)
								B(row, col1) = stoich(k)
							Next k
							' The B-only list overwrites B for its components after a and B
							' received the main coefficients.
							If hasBMatrix Then
								For k = 1 To nCompB
									iadxx(compIdsB(k))
									col1 = Iadx
									B(row, col1) = coefB(k)
								Next k
							End If
							' For these id ranges Gk is shifted, with the unshifted value kept in
							' Gk_Orig. A first coefficient above 1.5 with SC_Surf2 0 subtracts
							' (n-1)·log10 T, so n 2 and T 0.01 raise Gk by 2. With SC_Surf2 the
							' shift is n1·log10 T1 + n2·log10 T2 - log10(T1+T2). Gk_Orig2 keeps
							' the difference under SC_AdsorptionFiniteOption.
							If Idy(row) > 16010000 And Idy(row) < 16999999 Or Idy(row) > 17810000 And Idy(row) < 17850000 Or Idy(row) > 18810000 And Idy(row) < 18850000 Or Idy(row) > 19810000 And Idy(row) < 19850000 Or Idy(row) > 20810000 And Idy(row) < 20850000 Then
								If stoich(1) > 1.5 And SC_Surf2 = 0 Then
									iadxx(compIds(1))
									col1 = Iadx
									Gk_Orig(row) = Gk(row)
									gkShifted = True
									Gk(row) = Gk(row) - (stoich(1) - 1) * Log10(T(col1))
									If SC_AdsorptionFiniteOption Then
										Gk_Orig2(row) = Gk_Orig(row) - Gk(row)
									End If
									GoTo CheckShift
								End If
								If SC_Surf2 = 1 Then
									iadxx(compIds(1))
									col1 = Iadx
									iadxx(compIds(2))
									col2 = Iadx
									logT1 = Log10(T(col1))
									logT2 = Log10(T(col2))
									logTSum = Log10(T(col1) + T(col2))
									corr = stoich(1) * logT1 + stoich(2) * logT2 - logTSum
									Gk_Orig(row) = Gk(row)
									gkShifted = True
									Gk(row) = Gk(row) - corr
									If SC_AdsorptionFiniteOption Then
										Gk_Orig2(row) = Gk_Orig(row) - Gk(row)
									End If
								End If
							End If
							' Humic ids in 17000000..22999999 with two site components get the
							' same correction over two or three site columns. With n1 = n2 = 1 and
							' T1 = T2 = 0.5, corr is log10 0.25 - log10 1 ≈ -0.602, raising Gk by
							' 0.602.
							If Idy(row) > 17000000 And Idy(row) < 22999999 AndAlso (compIds(1) > 1710 And compIds(1) < 2299 And (compIds(2) > 1710 And compIds(2) < 2299)) Then
								iadxx(compIds(1))
								col1 = Iadx
								iadxx(compIds(2))
								col2 = Iadx
								If dentate = 3 Then
									iadxx(compIds(3))
									col3 = Iadx
									logT1 = Log10(T(col1))
									logT2 = Log10(T(col2))
									logT3 = Log10(T(col3))
									logTSum = Log10(T(col1) + T(col2) + T(col3))
									corr = stoich(1) * logT1 + stoich(2) * logT2 + stoich(3) * logT3 - logTSum
									gkShifted = True
									Gk_Orig(row) = Gk(row)
									Gk(row) = Gk(row) - corr
								ElseIf dentate = 2 Or dentate = 4 Then
									logT1 = Log10(T(col1))
									logT2 = Log10(T(col2))
									logTSum = Log10(T(col1) + T(col2))
									corr = stoich(1) * logT1 + stoich(2) * logT2 - logTSum
									gkShifted = True
									Gk_Orig(row) = Gk(row)
									Gk(row) = Gk(row) - corr
								End If
							End If
CheckShift:
							' Unshifted rows keep Gk_Orig equal to Gk, and the flag is reset for
							' the next copy. Each copy joins group 6 and goes to switcher with the
							' block type, which is 2 in the database-only pass.
							If Not gkShifted Then
								Gk_Orig(row) = Gk(row)
							End If
							gkShifted = False
							groupNo = 6
							Nn(6) = Nn(6) + 1
							switcher(row, groupNo, inType)
						Next copyNo
					End If
NextRecord:
				Next lineNo
			Loop
		Loop

		' After a database pass with two or more fixed rows, group 3 is put back in input order.
		' For the nth group-3 row, iadyy2 locates fixedIds(n), and exrow is called when that row
		' is elsewhere; nRows serves only as the target row here.
		If Nn(3) >= 2 And readDb Then
			row = Nn(1) + Nn(2) + 1
			k = Nn(1) + Nn(2) + Nn(3)
			total = 0
			For nRows = row To k
				total += 1
				iadyy2(fixedIds(total))
				pos = Iady
				groupNo = nRows
				If pos <> groupNo Then
					exrow(pos, groupNo)
				End If
			Next nRows
		End If
		' The row iadyy gives for species 2 goes to switcher as group 1 with type 3.
		iadyy(2)
		groupNo = 1
		inType = 3
		rowCopy = Iady
		switcher(rowCopy, groupNo, inType)
		' Irregular sweeps read their titration count and type/index pairs from file 1 after the
		' matrix.
		If mMulgen = "Irregular sweep" Then
			Alkoptin = "ir"
			Input(1, mNctitr)
			For row = 1 To mNctitr
				Input(1, mTyptitr(row))
				Input(1, mIdxtitr(row))
			Next row
		End If
		' Gc is sized to the final row count plus 2 without keeping old contents, and file 4 is
		' closed.
		row = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		ReDim Gc(row + 2)
		FileClose(4)
	End Sub

End Module
