Option Strict Off
Option Explicit On

Partial Module modMaindrive
	
	
	Public Sub SHM_Gelspecies(ByRef i As Integer, ByRef vmt21 As Boolean)
		Dim stoich(12) As Single
		Dim m(12) As Integer
		Dim clogam As Double
		Dim gkVal As Single
		Dim h As Double
		Dim wa As Single
		Dim alkfctVal As Single
		Dim Jfound As Boolean
		Dim year As Integer
		Dim anz As Integer
		Dim k, nr, ncp As Integer
		Dim species As String
		Dim description1, description2 As String
		Dim ladd As Single
		Dim dhaVal, dhbVal, spczVal As Single
		
		
		ChDir(Rundirectory2)
		FileOpen(19, Rundirectory2 & "\gelbase_2008.txt", OpenMode.Input)
		
		' Six temperature periods, 1799 to 2299, each a full pass over the database. Periods
		' absent from Idx are skipped.
		For year = 1799 To 2299 Step 100
			' Rewind to the first record so every period rereads the whole file.
			Seek(19, 1)
			Jfound = False
			For k = 1 To Nnn
				If Idx(k) = year Then
					Jfound = True
					Exit For
				End If
			Next k
			If Jfound = False Then
				
			Else
				' Period index into mLogkc. For example, year 1799 gives Int(601/100) = 6, and
				' 2299 gives 11.
				anz = Int((year - 1198) / 100)
100:
				Do 
					Input(19, nr)
					If nr = 0 Then
						Exit Do
					End If
					If (year > 1799) Then
						' Offsets species numbers per period so they stay distinct. For example,
						' year 1999 adds 2,000,000.
						nr = nr + (year - 1799) * 10000
					End If
					Input(19, species)
					' Values of complexes depend on T-Period of databasefile
					' Beispiel: Ca++ ... Sp(1)=18.1   at year 1900 =>anz=5
					' (Ionic radii like: 18.1-5xxx)   at year 2000 =>anz=6
					' xxx is deleted out of every speciesname of the database file;
					species = species & "(" & Trim(Str(anz)) & ")"
					' determination of adress of species in Spbasdat (m array of SHM)
					Input(19, h)
					Input(19, clogam)
					Input(19, wa)
					Input(19, gkVal)
					
					Input(19, spczVal)
					Input(19, dhaVal)
					Input(19, dhbVal)
					
					Input(19, alkfctVal)
					Input(19, ncp)
					For k = 1 To ncp
						Input(19, stoich(k))
						Input(19, m(k))
						' Component codes 1799 and 1703 move with the period. At year 1999 they
						' become 1999 and 1903.
						If m(k) = 1799 Then
							m(k) = 1799 + (year - 1799)
						End If
						If m(k) = 1703 Then
							m(k) = 1703 + (year - 1799)
						End If
					Next k
					Input(19, ladd)
					
					Input(19, description1)
					'here description of species is given
					Input(19, description2)
					' here description of species is given
					
					For k = 1 To ncp
						iadxx(m(k))
						' Every field of the record is already read, so jumping back skips just
						' this species and stays aligned.
						If Iadx = 0 Then GoTo 100
					Next k
					i = i + 1
					' Species arrays hold at most 4000 entries.
					If (i > 4000) Then
						Ierr = 2
						Call Erreur()
						'Muss zum Abbrechen des Programminhalts gerufen werden!
						Exit Sub
					End If
					
					Idy(i) = nr
					Dha(i) = dhaVal
					Dhb(i) = dhbVal
					Spcz(i) = spczVal
					
					Dh(i) = h
					Namn(i) = species
					' Stored as a power of ten. For example, wa = 2 gives 100.
					Maxgk(i) = 10 ^ (wa)
					Alkfct(i) = alkfctVal
					
					For k = 1 To ncp
						iadxx(m(k))
						a(i, Iadx) = stoich(k)
					Next k
					
					' For example, stoich(1) = 2 subtracts log10(2), about 0.301.
					Gk(i) = stoich(1) * mLogkc(anz) + clogam - Log10(CDbl(stoich(1)))
				Loop 
				
			End If
		Next year
		FileClose(19)
		
	End Sub
	
	
	Sub BLM_Readspecies(ByRef i As Integer, ByVal blmdatabase As String, ByVal blmendpoint As String, ByRef f50 As Double, ByVal blmtoxmode As String)
		
		Dim m(12) As Integer
		Dim stoich(12) As Single
		Dim nr, nc As Integer
		Dim k, j, l As Integer
		Dim species, name, name1, name2, name3, compmissing, vorz, oldspecies As String
		Dim h, clogk0 As Double
		Dim alkfctVal As Single
		Dim Jfound As Boolean
		Dim clogk1, wa1, ph50, tox, eslope As Double
		Dim wa, concfactor As Single
		Dim dhaVal, dhbVal, spczVal As Single
		Dim leng, slashpos As Integer
		
		Jfound = False
		' determine ID & endpoint,
		leng = Len(blmendpoint)
		' Expects "name1 / name2 / name3" with one space around each slash.
		slashpos = InStr(blmendpoint, "/")
		name1 = Mid(blmendpoint, 1, slashpos - 2)
		blmendpoint = Mid(blmendpoint, slashpos + 2, leng - slashpos)
		leng = Len(blmendpoint)
		slashpos = InStr(blmendpoint, "/")
		name2 = Mid(blmendpoint, 1, slashpos - 2)
		name3 = Mid(blmendpoint, slashpos + 2, leng - slashpos)
		
		'if value of model paper for EC50 is privided by user, he transfers
		'the value of ph50 = 0.5 in field SP-LOW of mintrabl_file.txt
		ChDir(Rundirectory2)
		FileOpen(20, blmdatabase, OpenMode.Input)
		
		' At most 100 blocks are read, ending early at the "xxx" marker.
		For j = 1 To 100
			Input(20, oldspecies)
			If oldspecies = "xxx" Then
				FileClose(20)
				Exit For
			End If
			Input(20, name)           ' ID
			Input(20, k)
			'first line of toxicity-definition
			Input(20, species)
			Input(20, vorz)
			Input(20, clogk0)
			Input(20, vorz)
			Input(20, tox)
			' A block matches when its first, ID and species fields equal name1, name2 and name3.
			If oldspecies = name1 And species = name3 And name = name2 Then
				Jfound = True
				clogk1 = clogk0       'transfer of f50
				wa1 = tox             'slope f50
			End If
			For l = 1 To k            '    first line of field k
				Input(20, oldspecies)
				Input(20, name)           ' ID
				Input(20, ph50)           ' pH50
				If clogk0 = 0.5 And Not tox = 0 Then
					tox = ph50
				Else
					clogk0 = ph50
				End If
				If oldspecies = name1 And species = name3 And name = name2 Then
					Jfound = True
					clogk1 = clogk0       'transfer of f50
					wa1 = tox             'slope f50
				End If
			Next l
			
			' This skip must read exactly the same fields as a species line, or later blocks are
			' misread.
			If Jfound = False Then          ' Not a tox-model in db =>
				For l = 1 To 10             ' second line of field k
					Input(20, nr)           ' Nr
					Input(20, vorz)
					For nc = 1 To 9
						Input(20, h)
					Next nc
					Input(20, k)          '   first number beond field k
					If nr = 0 Then Exit For
					For nc = 1 To k      '    ncp,m(j)
						Input(20, h)
						Input(20, h)
					Next nc
				Next l
				Input(20, vorz)         '    last line with m(1)
			Else
				For l = 1 To 10               ' second line of field k
					compmissing = "n"
					Input(20, nr)
					' In a matched block, nr = 0 ends all reading. Later blocks are never looked
					' at.
					If nr = 0 Then
						FileClose(20)
						Exit Sub
					End If
					Input(20, species)
					Input(20, eslope)
					Input(20, tox)
					Input(20, wa)
					Input(20, concfactor)
					' With Q*, species flagged by concfactor 1 take f50 or the matched slope
					' instead of their own value.
					If concfactor = 1 And BLM_FQoption = "Q*" Then
						If blmtoxmode = "y" Then
							tox = f50
						Else
							tox = wa1
						End If
					End If
					Input(20, spczVal)
					Input(20, dhaVal)
					Input(20, dhbVal)
					Input(20, dhbVal)
					Input(20, alkfctVal)
					Input(20, k)
					For nc = 1 To k
						Input(20, stoich(nc))
						Input(20, m(nc))
					Next nc
					If nr = 0 Then
						FileClose(20)
						Exit Sub
					End If
					'go through species in db file and compare it with Spbasdat
					'if one is missing skip the complete data set
					For nc = 1 To k
						iadxx(m(nc))
						If Iadx = 0 Then
							compmissing = "y"
						End If
					Next nc
					' Any component missing from the base data drops the whole species.
					If compmissing = "y" Then
					Else
						i = i + 1
						If i > 4000 Then
							Ierr = 2
							Erreur() 'Muss zum Abbrechen des Programminhalts gerufen werden!
							Exit Sub
						End If
						
						Idy(i) = nr
						Dha(i) = dhaVal
						Dhb(i) = dhbVal
						Gk(i) = tox
						Spcz(i) = spczVal
						Dh(i) = eslope
						If concfactor = 1 Then
							Aqflag2(i) = 2
						Else
							Aqflag2(i) = 0
						End If
						Namn(i) = species
						Maxgk(i) = 10 ^ (wa)
						Alkfct(i) = alkfctVal
						
						For nc = 1 To k
							iadxx(m(nc))
							a(i, Iadx) = stoich(nc)
						Next nc
					End If
				Next l
				' endif for field k and one line activity concentration
			End If
		Next j
		' End of j
		FileClose(20)
	End Sub
End Module
