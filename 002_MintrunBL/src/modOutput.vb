' Turns the solved speciation held in shared arrays into sweep results. It builds display names
' for species, matches them against the sweep output list (Coname, Cotype) and writes the
' requested numbers into Sweepvalue. outcmp copies Namn into mNamnout and flags which components
' and species appear in the sweep list. outspc refines the names, folds humic species that share a
' name into one table (mNamnhumic, mNoduplhumic) and reports concentrations, activities, gas
' pressures and Z- totals. outpc uses those flags and tables to split each component into
' dissolved, sorbed and bound amounts, and adds pH, pe/Eh and the charge balance, so the three are
' called as outcmp, outspc, outpc.
Option Strict Off
Option Explicit On

Module modOutput
    ''' <summary>
    ''' Dissolved anion and cation sums; ChargeBalance sets both to zero at the start of each call,
    ''' together with the shared Cationsum and Anionsum.
    ''' </summary>
    Dim mDissAnionsum As Double
    Dim mDissCationsum As Double
    ''' <summary>
    ''' True when more than one DOM slot of the same type and state is present, so outspc keeps the
    ''' slot number "(n)" in humic display names to tell them apart; outspc sets it to False before
    ''' each recount.
    ''' </summary>
    Dim mKeepnumbers As Boolean
    ''' <summary>
    ''' Number of distinct humic names collected by outspc; entries 1..mNohumic of the parallel
    ''' humic arrays below are valid, and outpc loops to this bound.
    ''' </summary>
    Dim mNohumic As Integer
    ''' <summary>
    ''' Parallel to mNamnhumic: the Idy code of the species that first created each humic entry.
    ''' </summary>
    Dim mIdyhumic(240) As Integer
    ''' <summary>
    ''' Humic entry key: the mNamnout name shared by every species folded into that entry, compared
    ''' by exact string equality.
    ''' </summary>
    Dim mNamnhumic(240) As String
    ''' <summary>
    ''' Display form of each humic entry, with the slot number possibly removed and the HFA prefix
    ''' adjusted to FA or HA.
    ''' </summary>
    Dim mNamn2humic(240) As String
    ''' <summary>
    ''' Working copy of the species names, filled by outcmp and then given suffixes in place by
    ''' outcmp and outspc; every name lookup against Coname in this module goes through it. Index
    ''' 1..4000 bounds the species count.
    ''' </summary>
    Dim mNamnout(4000) As String
    ''' <summary>
    ''' Per humic entry, how many species with that name the outspc output loop has passed; it
    ''' starts at 0 when the entry is created, and outpc compares its kj counters against it to find
    ''' the last duplicate of a name.
    ''' </summary>
    Dim mNoduplhumic(240) As Integer
    ''' <summary>
    ''' Per component position and per species position, whether the name is asked for in the sweep
    ''' list; outcmp sizes and fills both, so it has to run before outspc and outpc read them.
    ''' </summary>
    Dim mSweepcomps() As Boolean
    Dim mSweepspecs() As Boolean
    ''' <summary>
    ''' Last value from BLM_CalcFQ, copied into the "f (BLM)" and "Q* (BLM)" sweep entries.
    ''' </summary>
    Dim mBLM_FQ As Double

    ''' <summary>
    ''' Copies the species names, decides for each component and species whether it is requested in
    ''' the sweep list, and rewrites DOM-related names into the form the sweep list uses. A species
    ''' is flagged only after its display name is built, so mSweepspecs reflects the suffixed name
    ''' rather than the raw one.
    ''' </summary>
    Public Sub outcmp()
        Dim nxx As Integer
        Dim i As Integer
        Dim Ifenth As Integer
        Dim j As Integer
        Dim j1 As Integer
        Dim nspc As Integer
        Dim ics As Integer
        Dim Namn As String
        Dim LayerNo As String

        ' Total species over the six consecutive groups; mNamnout and mSweepspecs are indexed
        ' 1..nspc.
        nspc = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        nxx = Nnn
        ics = 1
        For i = 1 To nspc
            mNamnout(i) = modGlodek.Namn(i)
        Next i
        ' ReDim without Preserve resets every flag to False, so flags from a previous call never
        ' survive; the loops below only ever set flags to True.
        ReDim mSweepspecs(nspc)

        ReDim mSweepcomps(nxx)
        For j = 1 To nxx
            ' iadyy sets the shared Iady to the species position of component Idx(j), so a
            ' component is matched against the sweep list by the name of its own species.
            iadyy(Idx(j))
            i = Iady
            ' Any match sets the flag; duplicate names in Coname change nothing because the flag
            ' only goes from False to True.
            For j1 = 1 To Countess
                If Coname(j1) = mNamnout(i) Then
                    mSweepcomps(j) = True
                End If
            Next j1
        Next j
        For j = 1 To nspc
            ' Surface species coded 16010000..16999999 get a layer number from their code band:
            ' for example 16250000 is not below 16190000 but is below 16390000, so it becomes
            ' layer 2 and "X" turns into "X(2)". Names ending in "D" keep their plain name.
            If Idy(j) >= 16010000 And Idy(j) <= 16999999 Then
                If Idy(j) < 16190000 Then
                    LayerNo = "1"
                ElseIf Idy(j) < 16390000 Then
                    LayerNo = "2"
                ElseIf Idy(j) < 16590000 Then
                    LayerNo = "3"
                ElseIf Idy(j) < 16790000 Then
                    LayerNo = "4"
                Else
                    LayerNo = "5"
                End If
                If Microsoft.VisualBasic.Right(mNamnout(j), 1) <> "D" Then
                    Namn = mNamnout(j) & "(" & LayerNo & ")"
                Else
                    Namn = mNamnout(j)
                End If
            ElseIf (Idy(j) > 1710 And Idy(j) <= 1799 Or Idy(j) = 1341 Or Idy(j) = 1342) And (SHM_Mode = "Suspension") Or _
                   (Idy(j) > 17990000 And Idy(j) < 17999999) Then
                ' Codes 1711..1799, or 1341/1342 in Suspension mode, or 1799xxxx belong to DOM
                ' slot 6 and take "(aq)" or "(s)" from SHM_HFAstate(6); the three branches below
                ' do the same for slots 7, 8 and 9 with their own code bands.
                If SHM_HFAstate(6) = "Dissolved" Then
                    Namn = mNamnout(j) & "(aq)"
                End If
                If SHM_HFAstate(6) = "Solid" Then
                    Namn = mNamnout(j) & "(s)"
                End If
            ElseIf (Idy(j) > 1810 And Idy(j) <= 1899 Or Idy(j) = 1343 Or Idy(j) = 1344) And (SHM_Mode = "Suspension") Or _
                   (Idy(j) > 18990000 And Idy(j) < 18999999) Then
                If SHM_HFAstate(7) = "Dissolved" Then
                    Namn = mNamnout(j) & "(aq)"
                End If
                If SHM_HFAstate(7) = "Solid" Then
                    Namn = mNamnout(j) & "(s)"
                End If
            ElseIf (Idy(j) > 1910 And Idy(j) <= 1999 Or Idy(j) = 1351 Or Idy(j) = 1352) And (SHM_Mode = "Suspension") Or _
                   (Idy(j) > 19990000 And Idy(j) < 19999999) Then
                If SHM_HFAstate(8) = "Dissolved" Then
                    Namn = mNamnout(j) & "(aq)"
                End If
                If SHM_HFAstate(8) = "Solid" Then
                    Namn = mNamnout(j) & "(s)"
                End If
            ElseIf (Idy(j) > 2010 And Idy(j) <= 2099 Or Idy(j) = 1353 Or Idy(j) = 1354) And (SHM_Mode = "Suspension") Or _
                   (Idy(j) > 20990000 And Idy(j) < 20999999) Then
                If SHM_HFAstate(9) = "Dissolved" Then
                    Namn = mNamnout(j) & "(aq)"
                End If
                If SHM_HFAstate(9) = "Solid" Then
                    Namn = mNamnout(j) & "(s)"
                End If
            Else
                Namn = mNamnout(j)
            End If
            ' In Aqueous mode the soluble organic matter codes 1341..1364 are renamed to the HFA
            ' form with an "(aq)" ending, e.g. "FA..." becomes "HFA...(aq)" and "HA..." becomes
            ' "HFA...(aq)"; the result is stored back into mNamnout, so later methods see it.
            If Idy(j) >= 1341 And Idy(j) <= 1364 And SHM_Mode = "Aqueous" Then
                '.. Replace Mix HFA by Mix FA in case of soluble organic matter
                If Microsoft.VisualBasic.Left(Namn, 2) = "FA" Then
                    Namn = "H" & Namn
                End If
                If Microsoft.VisualBasic.Left(Namn, 2) = "HA" Then
                    Namn = Replace(Namn, "HA", "HFA")
                End If
                If Microsoft.VisualBasic.Right(Namn, 4) <> "(aq)" Then
                    Namn = Namn & "(aq)"
                End If
                mNamnout(j) = Namn
                ' Sweep list names starting with HFA get the same "(aq)" ending so they still
                ' compare equal to the renamed species; the ending test keeps a repeated call from
                ' appending it twice.
                For i = 1 To Countess
                    If Microsoft.VisualBasic.Left(Coname(i), 3) = "HFA" And _
                       Not (Microsoft.VisualBasic.Right(Coname(i), 4) = "(aq)") Then
                        Coname(i) = Coname(i) & "(aq)"
                    End If
                Next i
            End If
            ' In Suspension mode the names built above for DOM and its complexes replace the
            ' stored names, so outspc and outpc match on the suffixed form.
            If SHM_Mode = "Suspension" Then
                If Idy(j) >= 1341 And Idy(j) <= 1364 Then
                    mNamnout(j) = Namn
                ElseIf (Idy(j) > 1710 And Idy(j) <= 1799) Then
                    mNamnout(j) = Namn
                ElseIf (Idy(j) > 1810 And Idy(j) <= 1899) Then
                    mNamnout(j) = Namn
                ElseIf (Idy(j) > 1910 And Idy(j) <= 1999) Then
                    mNamnout(j) = Namn
                ElseIf (Idy(j) > 2010 And Idy(j) <= 2099) Then
                    mNamnout(j) = Namn
                End If
            End If
            ' Surface-complex names such as "(7)XD" carry a DOM slot number in the character after
            ' "("; only that one character is read, and slots 6 and up get the state suffix, e.g.
            ' "(7)XD" with SHM_HFAstate(7) = "Solid" becomes "(7)XD(s)". This suffix serves the
            ' sweep match only and is not written to mNamnout.
            If Microsoft.VisualBasic.Left(Namn, 1) = "(" And Microsoft.VisualBasic.Right(Namn, 1) = "D" Then
                Ifenth = CInt(Microsoft.VisualBasic.Mid(Namn, 2, 1))
                If Ifenth >= 6 Then
                    If SHM_HFAstate(Ifenth) = "Dissolved" Then
                        Namn = Namn & "(aq)"
                    Else
                        Namn = Namn & "(s)"
                    End If
                End If
            End If
            ' The species flag is set against the final display name, including every suffix added
            ' above.
            For i = 1 To Countess
                If Coname(i) = Namn Then
                    mSweepspecs(j) = True
                End If
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Builds the humic table and writes concentration, activity and partial-pressure sweep values
    ''' for each species group, moving between labelled blocks with GoTo. The first loop renames DOM
    ''' species and folds species with equal names into mNamnhumic, summing their concentrations;
    ''' the second walks species in group order, skips humic species until the last duplicate of a
    ''' name is reached, and then reports the summed value once at nosum.
    ''' </summary>
    Public Sub outspc()
        Dim j As Integer
        Dim Nb2 As Integer
        Dim index As Integer
        Dim ics As Integer
        Dim iiv As Integer
        Dim jjn As Integer
        Dim jkn As Integer
        Dim Nb1 As Integer
        Dim nx1 As Integer
        Dim nx2 As Integer
        Dim nnl As Integer
        Dim nspc As Integer
        Dim nxx As Integer
        Dim ks As Integer
        Dim ks1 As Integer
        Dim ks2 As Integer
        Dim mkfa As Integer
        Dim mkfas As Integer
        Dim mkha As Integer
        Dim mkhas As Integer
        Dim Iaq As Integer
        Dim Partp As Double
        Dim Namn As String
        Dim LayerNo As String
        Dim iflag2 As String
        Dim zreported As Boolean
        Dim humconc(240) As Double
        Dim LogActivity As Double
        Dim Activity As Double
        Dim dGf As Single
        Dim dhead(240) As Single
        Dim dGk(240) As Double
        Dim dGamma(240) As Double
        Dim humlogconc(240) As Double
        Dim ZcatnSHM(11) As Double
        ' Holds the mSweepspecs flag as text: with Option Strict Off the Boolean is stored as
        ' "True" or "False" and converted back when compared with True at nosum.
        Dim humsweep(240) As String
        Dim inoduplhumic(240) As Integer
        Dim humready(240) As String
        Dim newname As String

        ' With humox complexation and more than one adsorbent, species of groups 1 and 2 in the
        ' bands 8121021..8121138, 8221021..8221138 and 8321021..8321138 get " (1)", " (2)" or "
        ' (3)"; the test for a closing ")" keeps repeated calls from appending the suffix again.
        If SHM_Humoxcomplex > 0.5 And SC_Numads > 1.5 Then
            nnl = Nn(1) + Nn(2)
            For ks1 = 1 To nnl
                If Idy(ks1) > 8121020 And Idy(ks1) < 8121139 _
                    And Not (Microsoft.VisualBasic.Right(mNamnout(ks1), 1) = ")") Then
                    mNamnout(ks1) = mNamnout(ks1) & " (1)"
                ElseIf Idy(ks1) > 8221020 And Idy(ks1) < 8221139 _
                    And Not (Microsoft.VisualBasic.Right(mNamnout(ks1), 1) = ")") Then
                    mNamnout(ks1) = mNamnout(ks1) & " (2)"
                ElseIf Idy(ks1) > 8321020 And Idy(ks1) < 8321139 _
                    And Not (Microsoft.VisualBasic.Right(mNamnout(ks1), 1) = ")") Then
                    mNamnout(ks1) = mNamnout(ks1) & " (3)"
                End If
            Next ks1
        End If
        ' Kkthr = 2 returns here, after the suffixes but before the humic table is rebuilt, so
        ' mNohumic and the humic arrays keep whatever the previous call left for outpc.
        If Kkthr = 2 Then Exit Sub
        '
        '.. DOM: handle in a special way
        '
        nspc = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        nxx = Nnn
        index = 0
        ics = 1
        zreported = False
        ' The humic table is rebuilt from empty on every call that gets this far; inoduplhumic is
        ' the per-call count of species sharing each name.
        mNohumic = 0
        mKeepnumbers = False
        Array.Clear(inoduplhumic, 0, inoduplhumic.Length)
        If Idom = 5 And SHM_Mode = "Aqueous" Then
            If SHM_Humoxcomplex > 0.5 Then
                SHM_DissFArat = SHM_Fractdiss
            Else
                SHM_DissFArat = 1
            End If
        End If
        ' Counts DOM slots 6..11 by type and state, and a slot typed "Other" counts toward all
        ' four. Any count above one, e.g. slots 6 and 7 both dissolved fulvic acid giving mkfa =
        ' 2, means display names would collide without their slot number, so mKeepnumbers is set.
        ' The counters are locals and start at zero on each call.
        If Idom = 5 Or Idom = 6 Then
            '
            '.. Count DOMFA and DOMHA
            '
            For ks1 = 6 To 11
                If SHM_HFAstate(ks1) = "Dissolved" And SHM_HFAtype(ks1) = "Fulvic acid" Then
                    mkfa = mkfa + 1
                End If
                If SHM_HFAstate(ks1) = "Solid" And SHM_HFAtype(ks1) = "Fulvic acid" Then
                    mkfas = mkfas + 1
                End If
                If SHM_HFAstate(ks1) = "Dissolved" And SHM_HFAtype(ks1) = "Humic acid" Then
                    mkha = mkha + 1
                End If
                If SHM_HFAstate(ks1) = "Solid" And SHM_HFAtype(ks1) = "Humic acid" Then
                    mkhas = mkhas + 1
                End If
                If SHM_HFAtype(ks1) = "Other" Then
                    mkfa = mkfa + 1
                    mkfas = mkfas + 1
                    mkha = mkha + 1
                    mkhas = mkhas + 1
                End If
            Next ks1
            If mkfa > 1 Or mkfas > 1 Or mkha > 1 Or mkhas > 1 Then
                ' mKeepnumbers is private to this module and is set back to False on each call.
                mKeepnumbers = True
            End If
            ' Fills ZcatnSHM(6..11) with per-slot charge totals, reported later under the Z- sweep
            ' names.
            SHM_Calczconc(ZcatnSHM)
        End If
        For ks1 = 1 To nspc
            '
            '.. Adjust DOM ID
            '
            If Idy(ks1) >= 1341 And Idy(ks1) <= 1364 Or Idy(ks1) >= 13410000 And Idy(ks1) <= 13649999 Then
                ks2 = CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(Str(Idy(ks1))), 4))
                If ks2 = 1341 Or ks2 = 1342 Then ks2 = 6
                If ks2 = 1343 Or ks2 = 1344 Then ks2 = 7
                If ks2 = 1351 Or ks2 = 1352 Then ks2 = 8
                If ks2 = 1353 Or ks2 = 1354 Then ks2 = 9
                If ks2 = 1361 Or ks2 = 1362 Then ks2 = 10
                If ks2 = 1363 Or ks2 = 1364 Then ks2 = 11
                '
                '.. Replace Mix HFA by Mix FA in case of soluble organic matter
                '
                If SHM_HFAtype(ks2) = "Fulvic acid" And Idy(ks1) > 2500 Then
                    mNamnout(ks1) = Replace(mNamnout(ks1), "HFA", "FA")
                End If
                ' Humic acid slots replace HFA first and then any remaining FA, so both "HFA" and
                ' "FA" end up as "HA".
                If SHM_HFAtype(ks2) = "Humic acid" And Idy(ks1) > 2500 Then
                    mNamnout(ks1) = Replace(mNamnout(ks1), "HFA", "HA")
                    mNamnout(ks1) = Replace(mNamnout(ks1), "FA", "HA")
                End If
                '
                '.. Add solid indication for insoluble organic matter
                '
            ElseIf Idy(ks1) > 17990000 And Idy(ks1) < 17999999 Or Idy(ks1) > 18990000 And Idy(ks1) < 18999999 Or _
                   Idy(ks1) > 19990000 And Idy(ks1) < 19999999 Or Idy(ks1) > 20990000 And Idy(ks1) < 20999999 Or _
                   Idy(ks1) > 21990000 And Idy(ks1) < 21999999 Or Idy(ks1) > 22990000 And Idy(ks1) < 22999999 Then
                ' Eight-digit codes with 99 as third and fourth digits mark insoluble organic
                ' matter; the first two digits minus 11 give the slot, e.g. 18990005 gives 18 - 11
                ' = 7, and the name gets "(s)" when that slot is solid and "(aq)" otherwise.
                ks2 = CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(Str(Idy(ks1))), 2)) - 11
                If SHM_HFAstate(ks2) = "Solid" Then
                    mNamnout(ks1) = mNamnout(ks1) & "(s)"
                Else
                    mNamnout(ks1) = mNamnout(ks1) & "(aq)"
                End If
                '
                '.. Distinguish DOM in the surface complexes
                '
            ElseIf Microsoft.VisualBasic.Right(mNamnout(ks1), 1) = "D" Then
                ' Surface complexes ending in "D" take the slot from the character after "(" and
                ' get the same state suffix when the slot is 6 or higher; lower slots keep their
                ' name.
                ks2 = CInt(Microsoft.VisualBasic.Mid(mNamnout(ks1), 2, 1))
                If ks2 >= 6 Then
                    If SHM_HFAstate(ks2) = "Solid" Then
                        mNamnout(ks1) = mNamnout(ks1) & "(s)"
                    Else
                        mNamnout(ks1) = mNamnout(ks1) & "(aq)"
                    End If
                End If
            End If
            ' DOM species and their complexes (the 17xx..22xx bands or 17010000..22999999) join
            ' the humic table; the slot is again the first two digits minus 11, e.g. 2150 gives 21
            ' - 11 = 10 and 1805 gives 7.
            If Idy(ks1) = 1701 Or (Idy(ks1) >= 1710 And Idy(ks1) <= 1799) _
                Or Idy(ks1) = 1801 Or (Idy(ks1) >= 1810 And Idy(ks1) <= 1899) _
                Or Idy(ks1) = 1901 Or (Idy(ks1) >= 1910 And Idy(ks1) <= 1999) _
                Or (Idy(ks1) >= 2010 And Idy(ks1) <= 2099) Or (Idy(ks1) >= 2110 And Idy(ks1) <= 2199) _
                Or (Idy(ks1) >= 2210 And Idy(ks1) <= 2299) _
                Or (Idy(ks1) >= 17010000 And Idy(ks1) <= 22999999) Then
                ks2 = CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(Str(Idy(ks1))), 2)) - 11
                If Idy(ks1) > 1600 And Idy(ks1) < 1700 _
                Or (Idy(ks1) > 16110000 And Idy(ks1) < 16999999) Then
                    ks2 = (CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(Str(Idy(ks1))), 3)) - 159) \ 2
                End If
                ' A name already in the table only adds its concentration and raises inoduplhumic;
                ' GoTo Duphum then skips creating a second entry, so each name appears once
                ' however many species carry it.
                For ks = 1 To mNohumic
                    If mNamnout(ks1) = mNamnhumic(ks) Then
                        inoduplhumic(ks) = inoduplhumic(ks) + 1
                        humconc(ks) = humconc(ks) + C(ks1)
                        GoTo Duphum
                    End If
                Next ks
                ' New entry: the table holds up to 240 names, and mNoduplhumic starts at 0 so the
                ' output loop below can count this name afresh.
                mNohumic = mNohumic + 1
                mNoduplhumic(mNohumic) = 0
                inoduplhumic(mNohumic) = 1
                newname = mNamnout(ks1)
                ' Unless mKeepnumbers is set, the slot number is stripped from the display name,
                ' e.g. "(7)" for slot 7; Aqueous runs with more than one humic set keep it on the
                ' four-digit codes.
                If mKeepnumbers = False Then
                    If SHM_Nohumo > 1 And SHM_Mode = "Aqueous" And Idy(ks1) < 2500 Then
                        newname = newname
                    Else
                        newname = Replace(newname, "(" & Microsoft.VisualBasic.Trim(Str(ks2)) & ")", vbNullString)
                    End If
                End If
                ' For eight-digit codes "/HFA" in the display name becomes "/FA" or "/HA" by slot
                ' type, matching the renaming already applied to mNamnout.
                If SHM_HFAtype(ks2) = "Fulvic acid" And Idy(ks1) > 2500 Then
                    newname = Replace(newname, "/HFA", "/FA")
                End If
                If SHM_HFAtype(ks2) = "Humic acid" And Idy(ks1) > 2500 Then
                    newname = Replace(newname, "/HFA", "/HA")
                    newname = Replace(newname, "/FA", "/HA")
                End If
                ' mNamnhumic keeps the unmodified name as lookup key, while mNamn2humic holds the
                ' display form used as a title in outpc.
                mNamnhumic(mNohumic) = mNamnout(ks1)
                mNamn2humic(mNohumic) = newname

                mIdyhumic(mNohumic) = Idy(ks1)
                ' The first species seeds the summed concentration, and later duplicates add to it
                ' above; head, log K and activity coefficient come from this first species only.
                humconc(mNohumic) = C(ks1)
                dhead(mNohumic) = Dh(ks1)
                dGk(mNohumic) = Gk(ks1)
                dGamma(mNohumic) = Gamma(ks1)
                humready(mNohumic) = "n"
                humsweep(mNohumic) = mSweepspecs(ks1)
            End If
Duphum:
        Next ks1
        ' Dontprintspecies ends the call once the humic table is built, so outpc can still use it.
        If Dontprintspecies Then
            Exit Sub
        End If
        ' index is the species group (1..6) that j lies in, and ics the first position of the next
        ' group. When j reaches ics, index advances past empty groups, e.g. with Nn(1) = 5, Nn(2)
        ' = 0 and Nn(3) = 3, j = 6 moves index from 1 to 3 and ics from 6 to 9.
        For j = 1 To nspc
            If ics <> j Then
                iflag2 = "n"
            Else
                Do
                    index = index + 1
                    iflag2 = "y"
                Loop Until Nn(index) <> 0
                ' jkn and jjn count positions inside groups 3 and 2; resetting them on entry lets
                ' the end-of-group blocks at abc fire on the group's last member.
                If index = 3 Then jkn = 0
                If index = 2 Then jjn = 0
                ics = ics + Nn(index)
                ' Nb1..Nb2 spans group 3 and nx1..nx2 spans group 5, used by the end-of-group
                ' blocks below.
                Nb1 = Nn(1) + Nn(2) + 1
                Nb2 = Nn(1) + Nn(2) + Nn(3)
                nx1 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
                nx2 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
            End If
            '
            '.. EXCLUDE DOM and complexes with DOM ( Replace Mix HFA by Mix FA in case of DOM, so only one DOM FA and HA
            '
            If Idy(j) = 1701 Or (Idy(j) >= 1710 And Idy(j) <= 1799) _
                Or Idy(j) = 1801 Or (Idy(j) >= 1810 And Idy(j) <= 1899) _
                Or Idy(j) = 1901 Or (Idy(j) >= 1910 And Idy(j) <= 1999) _
                Or (Idy(j) >= 2010 And Idy(j) <= 2099) Or (Idy(j) >= 2110 And Idy(j) <= 2199) _
                Or (Idy(j) >= 2210 And Idy(j) <= 2299) _
                Or Idy(j) >= 17010000 And Idy(j) <= 22999999 _
                Or SC_FhHioption And (Idy(j) >= 1601 And Idy(j) <= 1699 _
                                      Or Idy(j) >= 16110000 And Idy(j) <= 16999999) Then
                ' Humic species, and with SC_FhHioption the 1601..1699 and 16110000..16999999
                ' species, are not reported one by one. Each pass over a name raises mNoduplhumic;
                ' when it equals the number of species sharing that name, the entry is marked
                ' ready and the summed value is reported once at nosum. Earlier duplicates and
                ' names not in the table go straight to nextspc.
                For ks = 1 To mNohumic
                    If mNamnout(j) <> mNamnhumic(ks) Then GoTo uniquehum
                    mNoduplhumic(ks) = mNoduplhumic(ks) + 1
                    If mNoduplhumic(ks) <> inoduplhumic(ks) Then GoTo uniquehum
                    humready(ks) = "y"
                    GoTo nosum
uniquehum:
                Next ks
                GoTo nextspc
            End If
            ' Negative values in group 4 are clamped to zero before they reach a sweep value or a
            ' logarithm.
            If index = 4 And C(j) < 0 Then
                C(j) = 0
            End If
            ' Groups 3 and above with Aqflag <= 0 report only concentration (group 4) or partial
            ' pressure (group 6) and skip the activity step by jumping to abc; these loops start
            ' at 2, so the first sweep entry is not written here.
            If index >= 3 Then
                If Aqflag(j) <= 0 Then
                    If index = 4 And mSweepspecs(j) = True Then
                        For ks = 2 To Countess
                            If mNamnout(j) = Coname(ks) Then
                                If Cotype(ks) = "Concentration" Then
                                    Sweepvalue(ks) = C(j)
                                End If
                                If Cotype(ks) = "Log Concentration" Then
                                    Sweepvalue(ks) = Math.Log10(C(j))
                                End If
                            End If
                        Next
                    End If
                    If index = 6 And mSweepspecs(j) = True Then
                        For ks = 2 To Countess
                            If mNamnout(j) = Coname(ks) Then
                                If Cotype(ks) = "Partial pressure" Then
                                    Sweepvalue(ks) = C(j)
                                End If
                            End If
                        Next
                    End If
                    GoTo abc
                End If
            End If
            ' Only species above Concval get an activity. Gc and Gamma are log10 values, so the
            ' log activity is their sum, e.g. Gc = -5 and Gamma = -0.1 give -5.1 and an activity
            ' of about 7.9e-6; a log activity of 200 or more gives 0 instead of an overflowing
            ' power.
            If C(j) > Concval Then
                '
                '.. Fug=activity
                '
                LogActivity = Gc(j) + Gamma(j)
                If LogActivity < 200 Then Activity = 10 ^ (LogActivity) Else Activity = 0
                dGf = 10 ^ (Gamma(j))
                ' The layer suffix is rebuilt with the same rule as outcmp, so the name compared
                ' below equals the one the sweep flag was set on.
                If Idy(j) >= 16010000 And Idy(j) <= 16999999 Then
                    If Idy(j) < 16190000 Then
                        LayerNo = "1"
                    ElseIf Idy(j) < 16390000 Then
                        LayerNo = "2"
                    ElseIf Idy(j) < 16590000 Then
                        LayerNo = "3"
                    ElseIf Idy(j) < 16790000 Then
                        LayerNo = "4"
                    Else
                        LayerNo = "5"
                    End If
                    If Microsoft.VisualBasic.Right(mNamnout(j), 1) <> "D" Then
                        newname = mNamnout(j) & "(" & LayerNo & ")"
                    Else
                        newname = mNamnout(j)
                    End If
                Else
                    newname = mNamnout(j)
                End If
                If mSweepspecs(j) = True Then
                    For ks = 1 To Countess
                        If newname = Coname(ks) Then
                            If Cotype(ks) = "Concentration" Then
                                Sweepvalue(ks) = C(j)
                            End If
                            If Cotype(ks) = "Log Concentration" Then
                                Sweepvalue(ks) = Math.Log10(C(j))
                            End If
                            If Cotype(ks) = "Activity" Then
                                Sweepvalue(ks) = Activity
                            End If
                            If Cotype(ks) = "Log Activity" Then
                                Sweepvalue(ks) = LogActivity
                            End If
                        End If
                    Next
                End If
            End If
abc:
            ' At the end of group 2 (jjn = Nn(2)), group 3 species with a positive Aqflag get a
            ' fixed activity: Aqflag holds minus the log activity, e.g. Aqflag = 7 gives log
            ' activity -7, Gc = -7 - Gamma, and C is recomputed from Gc. When group 2 is empty,
            ' index never equals 2, so neither this block nor the Z- report below runs.
            If index = 2 Then
                jjn = jjn + 1
                If Nn(2) = jjn Then
                    For ks1 = Nb1 To Nb2
                        If Aqflag(ks1) > 0 Then
                            LogActivity = -Aqflag(ks1)
                            Gc(ks1) = LogActivity - Gamma(ks1)
                            C(ks1) = 10 ^ (Gc(ks1))
                            '
                            '.. Fug=activity
                            '
                            If LogActivity < 200 Then Activity = 10 ^ (LogActivity) Else Activity = 0
                            dGf = 10 ^ (Gamma(ks1))
                            If mSweepspecs(ks1) = True Then
                                For ks = 1 To Countess
                                    If (mNamnout(ks1)) = Coname(ks) Then
                                        If Cotype(ks) = "Concentration" Then
                                            Sweepvalue(ks) = C(ks1)
                                        End If
                                        If Cotype(ks) = "Activity" Then
                                            Sweepvalue(ks) = Activity
                                        End If
                                        If Cotype(ks) = "Log Concentration" Then
                                            Sweepvalue(ks) = Math.Log10(C(ks1))
                                        End If
                                        If Cotype(ks) = "Log Activity" Then
                                            Sweepvalue(ks) = LogActivity
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next ks1
                End If
                ' zreported makes the Z- totals report once per call, even if this branch were reached
                ' again.
                If (Idom = 5 Or Idom = 6) And Not (zreported) Then
                    ' Each DOM slot with a positive SC_Solcon reports its ZcatnSHM total under a
                    ' name like "Z-(7)(aq)" or "Z-(7)(s)" from its state; Math.Log10 gives NaN or
                    ' negative infinity when that total is not positive.
                    For ks1 = 6 To 11
                        If SC_Solcon(ks1) > 0 Then
                            Namn = "Z-(" & Microsoft.VisualBasic.Trim(Str(ks1)) & ")"
                            If SHM_HFAstate(ks1) = "Dissolved" Then
                                Namn = Namn + "(aq)"
                            ElseIf SHM_HFAstate(ks1) = "Solid" Then
                                Namn = Namn + "(s)"
                            End If
                            Iaq = 17900000 + ks1
                            LogActivity = Math.Log10(ZcatnSHM(ks1))
                            For iiv = 2 To Countess
                                If Namn = Coname(iiv) Then
                                    If Cotype(iiv) = "Concentration" Then
                                        Sweepvalue(iiv) = ZcatnSHM(ks1)
                                    End If
                                    If Cotype(iiv) = "Log Concentration" Then
                                        Sweepvalue(iiv) = Math.Log10(ZcatnSHM(ks1))
                                    End If
                                End If
                            Next iiv
                        End If
                    Next ks1
                    zreported = True
                End If
            End If
            ' At the end of group 3, each gas writes 10^Gaspress to the first sweep entry when the
            ' names match. If the gas also appears as a group 5 species, the log pressure used for
            ' the "Partial pressure" entries is recomputed as Gk_Orig + Gc - Gk from the solved
            ' state.
            If index = 3 Then
                jkn = jkn + 1
                If Nn(3) = jkn And Gascount > 0 Then
                    For ks1 = 1 To Gascount
                        Partp = Gaspress(ks1)
                        If Coname(1) = Gasp_id(ks1) Then
                            Sweepvalue(1) = 10 ^ (Partp)
                        End If
                        For ks = nx1 To nx2
                            If mNamnout(ks) = (Gasp_id(ks1)) Then
                                '
                                '.. Let the gas be equilibrated itself with a constant partial pressure, or adjust the partial pressure
                                '
                                Partp = Gk_Orig(ks) + Gc(ks) - Gk(ks)
                            End If
                        Next
                        ' A pending LastCO2pressure overrides the first sweep entry and is then
                        ' cleared, so it applies to one call only.
                        If LastCO2pressure > 0 Then
                            Sweepvalue(1) = LastCO2pressure
                            LastCO2pressure = 0
                        End If
                        For ks = 2 To Countess
                            If Gasp_id(ks1) = Coname(ks) Then
                                If Cotype(ks) = "Partial pressure" Then
                                    Sweepvalue(ks) = 10 ^ (Partp)
                                End If
                            End If
                        Next
                    Next
                End If
            End If
            GoTo nextspc
nosum:
            '
            'Store outer layer value for humic material
            '
            For ks = 1 To mNohumic
                ' Only an entry marked ready is reported, and it is set back to "n" afterwards.
                ' Log10 here is the module function, which gives 0 for a non-positive sum. As in
                ' the per-species path, groups 3 and above only clamp negatives in group 4; below
                ' that, the summed concentration with the first species' activity coefficient
                ' gives the activity written to the sweep entries.
                If humready(ks) <> "n" Then
                    humlogconc(ks) = Log10(humconc(ks))
                    If index >= 3 Then
                        If index = 4 Then
                            If humconc(ks) < 0 Then
                                humconc(ks) = 0
                            End If
                        End If
                    ElseIf humconc(ks) > Concval Then
                        LogActivity = humlogconc(ks) + dGamma(ks)
                        Activity = 10 ^ (LogActivity)
                        dGf = 10 ^ (dGamma(ks))
                        If humsweep(ks) = True Then
                            '
                            'Fug=activity
                            '
                            For iiv = 1 To Countess
                                If mNamnhumic(ks) = Coname(iiv) Then
                                    If Cotype(iiv) = "Concentration" Then
                                        Sweepvalue(iiv) = humconc(ks)
                                    End If
                                    If Cotype(iiv) = "Log Concentration" Then
                                        Sweepvalue(iiv) = Math.Log10(humconc(ks))
                                    End If
                                    If Cotype(iiv) = "Activity" Then
                                        Sweepvalue(iiv) = Activity
                                    End If
                                    If Cotype(iiv) = "Log Activity" Then
                                        Sweepvalue(iiv) = LogActivity
                                    End If
                                End If
                            Next iiv
                        End If
                    End If
                    humready(ks) = "n"
                End If
            Next ks
nextspc:
        Next j
        ' The BLM value is computed after all species values of this call are final.
        If BLMoption = True Then BLM_CalcFQ()

    End Sub


    ''' <summary>
    ''' Reports how each component is distributed, then pH, pe/Eh and the charge balance. A first
    ''' pass per component works out the fraction held by each species and folds humic duplicates
    ''' using the tables from outspc; a second pass classifies each contribution B(j,i)*C(j) into
    ''' dissolved, sorbed and other totals and into bound-to-DOM, SOM, oxide and clay amounts, which
    ''' go to the sweep entries of flagged components.
    ''' </summary>
    Public Sub outpc()
        '
        ' Nb1 First aqueous species above pertinent site
        ' Nb2 Last aqueous species above pertinent site
        '
        Dim Nb1 As Integer
        Dim ics As Integer
        Dim ics2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim jb As Integer
        Dim ks1 As Integer
        Dim nxx As Integer
        ' Per DOM slot, how many site components the second pass has added to the slot totals.
        Dim Nfrec(11) As Integer
        Dim kinert As Integer
        Dim kinerta As Integer
        Dim kinertb As Integer
        Dim kinertc As Integer
        Dim keka As Integer
        Dim keka1 As Integer
        Dim idum As Integer
        Dim idat As Integer
        Dim jkads As Integer
        Dim ojc As Integer
        Dim ojcs As Integer
        Dim iv As Integer
        Dim ik As Integer
        Dim kw As Integer
        Dim Iofe As Integer
        Dim Nb2 As Integer
        Dim title As String
        Dim adsor As Double
        Dim kh2 As Double
        Dim totsite As Double
        ' Bound amounts per component position, filled in the second pass and reported only for
        ' flagged components.
        Dim boundDOM(120) As Double
        Dim OxideCaltot As Double
        Dim Itype As Integer
        Dim boundOxide(120) As Double
        Dim boundSOM(120) As Double
        Dim Othertot As Double
        ' Itm(1) is set when component 330 is present and Itm(2) when component 1 is present; they
        ' gate the pH and pe/Eh outputs at the end.
        Dim Itm(8) As Integer
        Dim kj1(240) As Integer
        Dim kj2(240) As Integer
        Dim kj3(240) As Integer
        Dim kj4(240) As Integer
        Dim kj5(240) As Integer
        Dim kj6(240) As Integer
        ' Per humic entry, the summed fraction of a DOM site component held by that entry: p7 for
        ' slot 6, p4 for 7, p5 for 8, p6 for 9, p9 for 10, p10 for 11. p8 is the running sum for
        ' humic species seen from other components.
        Dim p4(240) As Double
        Dim p5(240) As Double
        Dim p6(240) As Double
        Dim p7(240) As Double
        Dim p8(240) As Double
        Dim p9(240) As Double
        Dim p10(240) As Double
        Dim slotsorbedpct(11) As Double
        Dim slotdissolved(11) As Double
        Dim slotsorbed(11) As Double
        Dim slotdissolvedpct(11) As Double
        Dim slottotal(11) As Double
        Dim boundClay(120) As Double
        Dim fractionsorbed As Single
        Dim Totalcb As Single
        Dim OtherInert As Single
        Dim ph As Double
        Dim ipH As Integer
        Dim ipe As Integer
        Dim eH As Double

        Array.Clear(kj1, 0, kj1.Length)
        Array.Clear(kj2, 0, kj2.Length)
        Array.Clear(kj3, 0, kj3.Length)
        Array.Clear(kj4, 0, kj4.Length)
        Array.Clear(kj5, 0, kj5.Length)
        Array.Clear(kj6, 0, kj6.Length)
        nxx = Nnn
        For i = 1 To 8
            Itm(i) = 0
        Next i
        For j = 1 To nxx
            If Idx(j) = 330 Then
                Itm(1) = 330
            End If
            If Idx(j) = 1 Then
                Itm(2) = 1
            End If
        Next j
        ics = 1
        ' ics..ics2 spans groups 1 to 3; positions above jkads (group 3) count only when Aqflag
        ' reaches Concval.
        ics2 = Nn(1) + Nn(2) + Nn(3)
        jkads = Nn(1) + Nn(2)
        keka = 0
        keka1 = 0
        Array.Clear(p7, 0, p7.Length)
        Array.Clear(p4, 0, p4.Length)
        Array.Clear(p5, 0, p5.Length)
        Array.Clear(p6, 0, p6.Length)
        Array.Clear(p9, 0, p9.Length)
        Array.Clear(p10, 0, p10.Length)
        For i = 1 To nxx
            ' p8 is cleared for each component, so humic duplicates are summed within one
            ' component only, while p4..p10 keep accumulating over all components.
            Array.Clear(p8, 0, p8.Length)
            iadyy(Idx(i))
            idum = Iady
            ' Counts of DOM site components per slot; they are set back to zero before the second
            ' pass.
            If Idx(i) > 1710 And Idx(i) < 1779 Then
                kinert = kinert + 1
            ElseIf Idx(i) > 1810 And Idx(i) < 1879 Then
                kinerta = kinerta + 1
            ElseIf Idx(i) > 1910 And Idx(i) < 1979 Then
                kinertb = kinertb + 1
            ElseIf Idx(i) > 2010 And Idx(i) < 2079 Then
                kinertc = kinertc + 1
            ElseIf Idx(i) > 2110 And Idx(i) < 2179 Then
                keka = keka + 1
            ElseIf Idx(i) > 2210 And Idx(i) < 2279 Then
                keka1 = keka1 + 1
            End If
            '
            '.. Calculate total concentration of inert sorption species
            '
            kh2 = 0
            ' kh2 becomes the total of component i over groups 1 to 3, the sum of B(j,i)*C(j). For
            ' a DOM site component the first contributing species instead sets kh2 to the site
            ' concentration of its slot and leaves the loop, so fractions are relative to that
            ' site total.
            For j = ics To ics2
                If Math.Abs(B(j, i)) <= 0.001 Then GoTo cf
                If j > jkads Then
                    If Aqflag(j) < Concval Then
                        GoTo cf
                    End If
                End If
                If Idx(i) > 1710 And Idx(i) < 1799 Then
                    kh2 = SHM_Sitconc(6)
                    GoTo cg
                ElseIf Idx(i) > 1810 And Idx(i) < 1899 Then
                    kh2 = SHM_Sitconc(7)
                    GoTo cg
                ElseIf Idx(i) > 1910 And Idx(i) < 1999 Then
                    kh2 = SHM_Sitconc(8)
                    GoTo cg
                ElseIf Idx(i) > 2010 And Idx(i) < 2099 Then
                    kh2 = SHM_Sitconc(9)
                    GoTo cg
                ElseIf Idx(i) > 2110 And Idx(i) < 2199 Then
                    kh2 = SHM_Sitconc(10)
                    GoTo cg
                ElseIf Idx(i) > 2210 And Idx(i) < 2299 Then
                    kh2 = SHM_Sitconc(11)
                    GoTo cg
                End If
                kh2 = kh2 + B(j, i) * C(j)
cf:         Next j
' Components whose total is zero or within D0min of it are skipped, which also keeps the division
' below from running on zero.
cg:         If Math.Abs(kh2) <= D0min Then
                GoTo cih
            End If
            Array.Clear(kj1, 0, kj1.Length)
            Array.Clear(kj2, 0, kj2.Length)
            Array.Clear(kj3, 0, kj3.Length)
            Array.Clear(kj4, 0, kj4.Length)
            Array.Clear(kj5, 0, kj5.Length)
            Array.Clear(kj6, 0, kj6.Length)
            For j = ics To ics2
                title = mNamnout(j)
                If Math.Abs(B(j, i)) <= 0.001 Then
                    GoTo cii
                End If
                If j > jkads Then
                    If Aqflag(j) < Concval Then
                        GoTo cii
                    End If
                End If
                ' Fraction of component i carried by species j, e.g. B = 2, C = 1e-6 and kh2 =
                ' 4e-6 give 0.5.
                adsor = B(j, i) * C(j) / kh2
                ' A slot-6 humic species seen from another component is summed per humic entry in
                ' p8; only when kj1 reaches the duplicate count mNoduplhumic left by outspc is the
                ' summed fraction used, with the display name as title. Seen from a slot-6 site
                ' component, the fraction goes to p7 instead. The five blocks below repeat this
                ' for slots 7 to 11.
                If Idy(j) >= 1710 And Idy(j) <= 1799 Or Idy(j) >= 17100000 And Idy(j) <= 17999999 Then
                    If Idx(i) < 1710 Or Idx(i) > 1799 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj1(jb) = kj1(jb) + 1
                                If kj1(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 1710 And Idx(i) <= 1799 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p7(jb) = p7(jb) + adsor
                            End If
                        Next jb
                    End If
                End If
                If Idy(j) >= 1810 And Idy(j) <= 1899 Or Idy(j) >= 18100000 And Idy(j) <= 18999999 Then
                    If Idx(i) < 1810 Or Idx(i) > 1899 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj2(jb) = kj2(jb) + 1
                                If kj2(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 1810 And Idx(i) <= 1899 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p4(jb) = p4(jb) + adsor
                            End If
                        Next jb
                    End If
                End If


                If Idy(j) >= 1910 And Idy(j) <= 1999 Or Idy(j) >= 19100000 And Idy(j) <= 19999999 Then
                    If Idx(i) < 1910 Or Idx(i) > 1999 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj3(jb) = kj3(jb) + 1
                                If kj3(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 1910 And Idx(i) <= 1999 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p5(jb) = p5(jb) + adsor
                            End If
                        Next jb
                    End If
                End If
                If Idy(j) >= 2010 And Idy(j) <= 2099 Or Idy(j) >= 20100000 And Idy(j) <= 20999999 Then
                    If Idx(i) < 2010 Or Idx(i) > 2099 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj4(jb) = kj4(jb) + 1
                                If kj4(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 2010 And Idx(i) <= 2099 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p6(jb) = p6(jb) + adsor
                            End If
                        Next jb
                    End If
                End If
                If Idy(j) >= 2110 And Idy(j) <= 2199 Or Idy(j) >= 21100000 And Idy(j) <= 21999999 Then
                    If Idx(i) < 2110 Or Idx(i) > 2199 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj5(jb) = kj5(jb) + 1
                                If kj5(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 2110 And Idx(i) <= 2199 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p9(jb) = p9(jb) + adsor
                            End If
                        Next jb
                    End If
                End If
                If Idy(j) >= 2210 And Idy(j) <= 2299 Or Idy(j) >= 22100000 And Idy(j) <= 22999999 Then
                    If Idx(i) < 2210 Or Idx(i) > 2299 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p8(jb) = p8(jb) + adsor
                                kj6(jb) = kj6(jb) + 1
                                If kj6(jb) <> mNoduplhumic(jb) Then
                                    GoTo cii
                                End If
                                adsor = p8(jb)
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    ElseIf Idx(i) >= 2210 And Idx(i) <= 2299 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                p10(jb) = p10(jb) + adsor
                            End If
                        Next jb
                    End If
                End If


                ' Species of the last code in each slot band (xx99 or xx99xxxx) take the humic
                ' display name when the component is itself one of those codes.
                If Idy(j) = 1799 Or Idy(j) = 1899 Or Idy(j) = 1999 Or Idy(j) = 2099 Or Idy(j) = 2199 Or Idy(j) = 2299 _
                                Or Idy(j) > 17990000 And Idy(j) < 17999999 _
                                Or Idy(j) > 18990000 And Idy(j) < 18999999 _
                                Or Idy(j) > 19990000 And Idy(j) < 19999999 _
                                Or Idy(j) > 20990000 And Idy(j) < 20999999 _
                                Or Idy(j) > 21990000 And Idy(j) < 21999999 _
                                Or Idy(j) > 22990000 And Idy(j) < 22999999 Then
                    If Idx(i) = 1799 Or Idx(i) = 1899 Or Idx(i) = 1999 Or Idx(i) = 2099 Or Idx(i) = 2199 Or Idx(i) = 2299 Then
                        For jb = 1 To mNohumic
                            If mNamnout(j) = mNamnhumic(jb) Then
                                title = mNamn2humic(jb)
                            End If
                        Next jb
                    End If
                End If

                ' Converted to a percentage; DOM site components stop here, while other components
                ' get a layer suffix on the title when more than one adsorbent is set.
                adsor = adsor * 100
                If Idx(i) > 1710 And Idx(i) < 1799 Then
                    GoTo cji
                End If
                If Idx(i) > 1810 And Idx(i) < 1899 Then
                    GoTo cji
                End If
                If Idx(i) > 1910 And Idx(i) < 1999 Then
                    GoTo cji
                End If
                If Idx(i) > 2010 And Idx(i) < 2099 Then
                    GoTo cji
                End If
                If Idx(i) > 2110 And Idx(i) < 2199 Then
                    GoTo cji
                End If
                If Idx(i) > 2210 And Idx(i) < 2299 Then
                    GoTo cji
                End If
                If SC_Numads > 1 Then
                    If Idy(j) >= 16100000 And Idy(j) <= 16199999 Then
                        title = title & " (1)"
                    ElseIf Idy(j) >= 16300000 And Idy(j) <= 16399999 Then
                        title = title & " (2)"
                    ElseIf Idy(j) >= 16500000 And Idy(j) <= 16599999 Then
                        title = title & " (3)"
                    ElseIf Idy(j) >= 16700000 And Idy(j) <= 16799999 Then
                        title = title & " (4)"
                    ElseIf Idy(j) >= 16900000 And Idy(j) <= 16999999 Then
                        title = title & " (5)"
                    End If
                End If
cji:
cii:        Next j
cih:    Next i
        ' With Idom = 5, the per-slot sums p7..p10 are turned into percentages slot by slot,
        ' stopping at the first slot whose SC_Solcon is zero.
        If Idom = 5 Then
            For ks1 = 6 To 11
                If SC_Solcon(ks1) = 0 Then
                    Exit For
                End If
                For jb = 1 To mNohumic
                    If ks1 = 6 Then adsor = p7(jb) * 100
                    If ks1 = 7 Then adsor = p4(jb) * 100
                    If ks1 = 8 Then adsor = p5(jb) * 100
                    If ks1 = 9 Then adsor = p6(jb) * 100
                    If ks1 = 10 Then adsor = p9(jb) * 100
                    If ks1 = 11 Then adsor = p10(jb) * 100
                    If mIdyhumic(jb) = 1799 Or mIdyhumic(jb) = 1899 Or mIdyhumic(jb) = 1999 Or mIdyhumic(jb) = 2099 Or mIdyhumic(jb) = 2199 Or mIdyhumic(jb) = 2299 _
                                    Or mIdyhumic(jb) > 17990000 And mIdyhumic(jb) < 17999999 _
                                    Or mIdyhumic(jb) > 18990000 And mIdyhumic(jb) < 18999999 _
                                    Or mIdyhumic(jb) > 19990000 And mIdyhumic(jb) < 19999999 _
                                    Or mIdyhumic(jb) > 20990000 And mIdyhumic(jb) < 20999999 _
                                    Or mIdyhumic(jb) > 21990000 And mIdyhumic(jb) < 21999999 _
                                    Or mIdyhumic(jb) > 22990000 And mIdyhumic(jb) < 22999999 Then
                    End If
                Next jb
            Next ks1
        End If

        ' Ranges for the second pass: ojc ends group 2, ojcs ends group 3, and Nb1..Nb2 spans
        ' group 4.
        ojc = Nn(1) + Nn(2)
        ojcs = Nn(1) + Nn(2) + Nn(3)
        Nb1 = ojc + Nn(3) + 1
        Nb2 = Nb1 + Nn(4) - 1
        kinert = 0
        kinerta = 0
        kinertb = 0
        kinertc = 0
        keka = 0
        keka1 = 0
        Array.Clear(boundDOM, 0, boundDOM.Length)
        Array.Clear(boundSOM, 0, boundSOM.Length)
        Array.Clear(boundClay, 0, boundClay.Length)
        Array.Clear(boundOxide, 0, boundOxide.Length)
        Array.Clear(slotdissolved, 0, slotdissolved.Length)
        Array.Clear(slotdissolvedpct, 0, slotdissolvedpct.Length)
        Array.Clear(slotsorbed, 0, slotsorbed.Length)
        Array.Clear(slottotal, 0, slottotal.Length)
        Array.Clear(slotsorbedpct, 0, slotsorbedpct.Length)
        For i = 1 To nxx
            kh2 = 0
            OxideCaltot = 0
            Othertot = 0
            ' Components in these code bands are left out of the distribution and its sweep
            ' outputs.
            If Idx(i) >= 1090 And Idx(i) <= 1092 Then GoTo cjm
            If Idx(i) >= 1601 And Idx(i) <= 1603 Then GoTo cjm
            If Idx(i) >= 1621 And Idx(i) <= 1623 Then GoTo cjm
            If Idx(i) >= 1641 And Idx(i) <= 1643 Then GoTo cjm
            If Idx(i) >= 1661 And Idx(i) <= 1663 Then GoTo cjm
            If Idx(i) >= 1681 And Idx(i) <= 1683 Then GoTo cjm
            If Idx(i) >= 1703 And Idx(i) <= 1708 Then GoTo cjm
            If Idx(i) >= 1803 And Idx(i) <= 1808 Then GoTo cjm
            If Idx(i) >= 1903 And Idx(i) <= 1908 Then GoTo cjm
            If Idx(i) >= 2003 And Idx(i) <= 2008 Then GoTo cjm
            If Idx(i) >= 2103 And Idx(i) <= 2108 Then GoTo cjm
            If Idx(i) >= 2203 And Idx(i) <= 2208 Then GoTo cjm
            If Idx(i) >= 998 And Idx(i) <= 1021 Then GoTo cjm
            If Idx(i) >= 1301 And Idx(i) <= 1329 Then GoTo cjm
            If Idx(i) = 1401 Or Idx(i) = 1799 Or Idx(i) = 1899 Or Idx(i) = 1999 Or Idx(i) = 2099 Or _
               Idx(i) = 2199 Or Idx(i) = 2299 Then GoTo cjm

            '
            '.. Calculate total concentration of inert sorption species
            '
            For j = 1 To ojcs
                ' Each contribution B(j,i)*C(j) goes to one of kh2 (dissolved), OxideCaltot
                ' (sorbed) or Othertot through the first matching branch, except humox complexes,
                ' which are split between the first two; group 3 species below Concval are left
                ' out.
                If Math.Abs(B(j, i)) <= 0.001 Then GoTo cjk
                If j > ojc Then
                    If Aqflag(j) < Concval Then
                        GoTo cjk
                    End If
                End If
                ' Humox complexes split by SHM_Fractnsb: that fraction counts as sorbed and the
                ' rest as dissolved, e.g. B*C = 2e-6 with 0.25 gives 0.5e-6 sorbed and 1.5e-6
                ' dissolved. For components outside 1110..1199 the fraction comes from the
                ' component whose code is the first four digits of Idy, found with iadxx through
                ' Iadx.
                If SHM_Humoxcomplex > 0.5 And (Idy(j) >= 11000000 And Idy(j) <= 11999999 _
                            Or (Idy(j) >= 1110 And Idy(j) <= 1199)) Then
                    '
                    '.. Humox complexation
                    '
                    If Idx(i) >= 1110 And Idx(i) <= 1199 Then
                        OxideCaltot = OxideCaltot + B(j, i) * C(j) * SHM_Fractnsb(i)
                        kh2 = kh2 + B(j, i) * C(j) * (1 - SHM_Fractnsb(i))
                    Else
                        iv = Val(Microsoft.VisualBasic.Left(CStr(Idy(j)), 4))
                        iadxx(iv)
                        OxideCaltot = OxideCaltot + B(j, i) * C(j) * SHM_Fractnsb(Iadx)
                        kh2 = kh2 + B(j, i) * C(j) * (1 - SHM_Fractnsb(Iadx))
                    End If
                    '
                    '.. Counter ion complexation
                    '
                ElseIf Idy(j) >= 1611 And Idy(j) <= 1620 Or Idy(j) >= 1631 And Idy(j) <= 1640 Or _
                       Idy(j) >= 1651 And Idy(j) <= 1660 Or Idy(j) >= 1671 And Idy(j) <= 1680 Or _
                       Idy(j) >= 1691 And Idy(j) <= 1699 Or Idy(j) >= 16010000 And Idy(j) <= 16999999 Or _
                       Idy(j) >= 13010000 And Idy(j) <= 13399999 Then
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                ElseIf Idy(j) = 1607 Or Idy(j) = 1617 Or Idy(j) = 1627 Or Idy(j) = 1637 Or Idy(j) = 1647 Or _
                       Idy(j) = 1657 Then '..major cation
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                    '..DOM species (suspension)
                ElseIf (Idy(j) >= 1701 And Idy(j) <= 2299 Or Idy(j) >= 17010000) And Idom = 5 And _
                        (SHM_Mode = "Suspension") And Aqflag2(j) = 1 Then
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                ElseIf Right(mNamnout(j), 1) = "D" And Idom <> 6 Then
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                ElseIf Right(mNamnout(j), 4) = "D(s)" Then
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                ElseIf (Idy(j) >= 1341 And Idy(j) <= 1364 Or Idy(j) >= 13410000 And Idy(j) <= 13649999 _
                        ) And Idom = 6 And (SHM_Mode = "Suspension") And Aqflag2(j) = 1 Then
                    OxideCaltot = OxideCaltot + B(j, i) * C(j)
                    boundSOM(i) = boundSOM(i) + B(j, i) * C(j)
                ElseIf Left(mNamnout(j), 1) = "(" _
                            And (Right(mNamnout(j), 1) = "D" Or Right(mNamnout(j), 4) = "D(s)") _
                            And (DL_PermanentSurf Or DL_PermanentInt) Then
                    ' With Option Strict Off the single character after "(" converts to the
                    ' integer slot, e.g. "(7)XD" gives 7, used to check DL_M40 for that slot.
                    Iofe = Mid(mNamnout(j), 2, 1)
                    If DL_M40(Iofe) > 0 Then
                        OxideCaltot = OxideCaltot + B(j, i) * C(j)
                    End If
                ElseIf Left(mNamnout(j), 2) = "S-" And Right(mNamnout(j), 3) = "(s)" Then
                    Othertot = Othertot + B(j, i) * C(j)
                Else
                    kh2 = kh2 + B(j, i) * C(j)
                End If
                ' Second classification chain: independently of the split above, the same
                ' contribution is added to at most one bound-to total according to name pattern,
                ' code band and Aqflag2.
                If (Left(mNamnout(j), 3) = "(6)" Or Left(mNamnout(j), 3) = "(7)" Or _
                    Left(mNamnout(j), 3) = "(8)" Or Left(mNamnout(j), 3) = "(9)" Or _
                    Left(mNamnout(j), 4) = "(10)" Or Left(mNamnout(j), 4) = "(11)") And _
                    (SHM_Mode = "Aqueous" Or (SHM_Mode = "Suspension" And Idom = 6)) _
                    And (Right(mNamnout(j), 1) = "D" Or _
                         Right(mNamnout(j), 5) = "D(aq)") Then
                    boundDOM(i) = boundDOM(i) + B(j, i) * C(j)
                ElseIf (Idy(j) >= 17000000 And Idy(j) <= 22999999 Or _
                        (Idy(j) >= 1701 And Idy(j) <= 2299)) _
                         And Aqflag2(j) = 0 Then
                    boundDOM(i) = boundDOM(i) + B(j, i) * C(j)
                ElseIf (Idy(j) >= 13410000 And Idy(j) <= 13649999 Or _
                        (Idy(j) >= 1341 And Idy(j) <= 1364)) _
                         And Aqflag2(j) = 0 Then
                    boundDOM(i) = boundDOM(i) + B(j, i) * C(j)
                ElseIf Idy(j) > 1440000 And Idy(j) < 1469999 Then
                    '
                    '.. Nonideal species
                    '
                    boundDOM(i) = boundDOM(i) + B(j, i) * C(j)
                ElseIf (Left(mNamnout(j), 3) = "(6)" Or Left(mNamnout(j), 3) = "(7)" Or _
                    Left(mNamnout(j), 3) = "(8)" Or Left(mNamnout(j), 3) = "(9)" Or _
                    Left(mNamnout(j), 4) = "(10)" Or Left(mNamnout(j), 4) = "(11)") And _
                    Right(mNamnout(j), 4) = "D(s)" Then
                    boundSOM(i) = boundSOM(i) + B(j, i) * C(j)
                ElseIf (Idy(j) >= 17000000 And Idy(j) <= 22999999 Or _
                        (Idy(j) >= 1701 And Idy(j) <= 2299)) _
                         And Aqflag2(j) = 1 Then
                    boundSOM(i) = boundSOM(i) + B(j, i) * C(j)
                ElseIf Left(mNamnout(j), 1) = "(" _
                            And (Right(mNamnout(j), 1) = "D" Or Right(mNamnout(j), 4) = "D(s)") _
                            And (DL_PermanentSurf Or DL_PermanentInt) Then
                    Iofe = Mid(mNamnout(j), 2, 1)
                    If DL_M40(Iofe) > 0 Then
                        boundClay(i) = boundClay(i) + B(j, i) * C(j)
                    End If
                ElseIf Idy(j) >= 16010000 And Idy(j) <= 16999999 Then
                    boundOxide(i) = boundOxide(i) + B(j, i) * C(j)
                End If
cjk:        Next j
            ' Components with a code above 2, except 330, also count group 4 species as other
            ' material, leaving out names ending "(g)".
            If Idx(i) > 2 And Not (Idx(i) = 330) Then
                For j = Nb1 To Nb2
                    If Math.Abs(B(j, i)) <= 0.001 Or _
                       Right(mNamnout(j), 3) = "(g)" Then GoTo cjl
                    Othertot = Othertot + B(j, i) * C(j)
cjl:            Next j
            End If
            Itype = Idx(i)
            ' Percentages of the component total, e.g. kh2 = 3, OxideCaltot = 1 and Othertot = 0
            ' give 75 dissolved and 25 sorbed; a total within D0min of zero gives zeros instead of
            ' a division.
            totsite = kh2 + OxideCaltot + Othertot 'total concentration of all sites
            If Math.Abs(totsite) > D0min Then
                Totalcb = CSng(kh2 / totsite * 100.0#)
                fractionsorbed = CSng(OxideCaltot / totsite * 100.0#)
                OtherInert = CSng(Othertot / totsite * 100.0#) 'Fraction of other types of material
            Else
                Totalcb = 0.0#
                fractionsorbed = 0.0#
                OtherInert = 0.0#
            End If
            iadyy(Idx(i))
            idat = Iady
            ' DOM site components are added to their slot totals, with slot = Int(Idx/100) - 11,
            ' e.g. 1845 gives 18 - 11 = 7. Slot percentages are taken once the slot has counted 8
            ' * SHM_Hetsitei components, so they use the complete slot totals.
            If Idx(i) > 1710 And Idx(i) < 1799 Or Idx(i) > 1810 And Idx(i) < 1899 Or Idx(i) > 1910 And Idx(i) < 1999 Or _
                Idx(i) > 2010 And Idx(i) < 2099 Or Idx(i) > 2110 And Idx(i) < 2199 Or Idx(i) > 2210 And Idx(i) < 2299 Then
                kw = CInt(Int(Idx(i) / 100) - 11)
                Nfrec(kw) = Nfrec(kw) + 1
                slotdissolved(kw) = kh2 + slotdissolved(kw)
                slottotal(kw) = totsite + slottotal(kw)
                slotsorbed(kw) = OxideCaltot + slotsorbed(kw)
                If Nfrec(kw) = 8 * SHM_Hetsitei Then
                    slotdissolvedpct(kw) = slotdissolved(kw) / slottotal(kw) * 100
                    slotsorbedpct(kw) = slotsorbed(kw) / slottotal(kw) * 100
                End If
                GoTo cjm
            End If
            ' Only components flagged by outcmp write "Total dissolved" and "Total sorbed",
            ' matched by the name of the component's own species.
            If Not mSweepcomps(i) Then GoTo cjm
            For ik = 1 To Countess
                If mNamnout(idat) <> Coname(ik) Then GoTo cjs
                If Cotype(ik) = "Total dissolved" Then Sweepvalue(ik) = kh2
                If Cotype(ik) = "Total sorbed" Then Sweepvalue(ik) = OxideCaltot
cjs:        Next
cjm:    Next i
        ' Bound-to amounts go to the sweep entries of flagged components with codes below 998,
        ' except code 2.
        If Idom > 0.5 Or SC_Iads(1) > 0.5 Then
            For i = 1 To Nnn
                If Idx(i) >= 998 Then GoTo cio
                If Idx(i) = 2 Then GoTo cio
                iadyy(Idx(i))
                idat = Iady
                If Not mSweepcomps(i) Then GoTo cio
                For ik = 1 To Countess
                    If mNamnout(idat) <> Coname(ik) Then GoTo cin
                    If Cotype(ik) = "Bound to DOM" Then Sweepvalue(ik) = boundDOM(i)
                    If Cotype(ik) = "Bound to SOM" Then Sweepvalue(ik) = boundSOM(i)
                    If Cotype(ik) = "Bound to Oxide" Then Sweepvalue(ik) = boundOxide(i)
                    If Cotype(ik) = "Bound to Clay" Then Sweepvalue(ik) = boundClay(i)
cin:            Next
cio:        Next
        End If
        ' ChargeBalance refreshes Cationsum and Anionsum; Diff is then derived from them as a
        ' percentage, the same way ChargeBalance does.
        ChargeBalance()
        Diff = 0.0#
        If Math.Abs(Cationsum + Anionsum) > D0min Then
            Diff = Math.Abs((Anionsum - Cationsum) / (Anionsum + Cationsum))
        End If
        Diff = Diff * 100
        ' pH comes from Systemph when Chargeoption is set and otherwise from minus Gx of component
        ' 330; both branches compute it the same way whatever Lastime holds.
        If Itm(1) = 330 And Lastime = "y" Then
            ipH = 330
            iadxx(ipH)
            If Chargeoption Then
                ph = Systemph
            Else
                ph = -Gx(Iadx)
            End If
        ElseIf Itm(1) = 330 Then
            ipH = 330
            iadxx(ipH)
            If Chargeoption Then
                ph = Systemph
            Else
                ph = -Gx(Iadx)
            End If
        End If
        If Itm(1) = 330 Then
            For j = 1 To Countess
                If Coname(j) = "pH" Then Sweepvalue(j) = ph
            Next j
        End If
        ' pe is minus Gx of component 1, and Eh scales it by temperature, e.g. pe = 4 at Tempk =
        ' 298.15 gives 4 * 298.15 * 1000 / 5040.24, about 236.6.
        If Itm(2) = 1 And Lastime = "y" Then
            ipe = 1
            iadxx(ipe)
            eH = -Gx(Iadx) * Tempk * 1000.0# / 5040.24
            For ik = 1 To Countess
                If Coname(ik) = "pe" Then
                    Sweepvalue(ik) = -Gx(Iadx)
                ElseIf Coname(ik) = "Eh" Then
                    Sweepvalue(ik) = eH
                End If
            Next
        ElseIf Itm(2) = 1 Then
            ipe = 1
            iadxx(ipe)
            eH = -Gx(Iadx) * Tempk * 1000.0# / 5040.24
            For ik = 1 To Countess
                If Coname(ik) = "pe" Then
                    Sweepvalue(ik) = -Gx(Iadx)
                ElseIf Coname(ik) = "Eh" Then
                    Sweepvalue(ik) = eH
                End If
            Next
        End If
        ' The adsorption printout runs when any SC_Iads entry exceeds 1 or the DOM mode is 5 or 6.
        If SC_Iads.Max() > 1 Or Idom = 5 Or Idom = 6 Then
            SC_adsprnt()
        End If
    End Sub

    ''' <summary>
    ''' Base-10 logarithm that returns 0, the default of the return variable, for zero or negative
    ''' input rather than NaN or negative infinity, e.g. Log10(1000) = 3 and Log10(0) = 0. X is
    ''' ByRef but left unchanged.
    ''' </summary>
    Function Log10(ByRef X As Double) As Double

        If X <= 0.0# Then
        Else
            Log10 = Math.Log(X) / Math.Log(10.0#)
        End If

    End Function

    '
    'Subroutine to calculate charge balance
    '
    Public Sub ChargeBalance()
        Dim charge As Single
        Dim index As Integer
        Dim Nb1 As Integer
        Dim Nb2 As Integer
        Dim nx2 As Integer
        Dim j As Integer
        ' Sums charge times concentration over groups 1 to 3 into Cationsum and Anionsum, with
        ' anions as a positive amount, then sets Diff to the imbalance in percent, e.g. cations
        ' 1.0e-3 and anions 0.9e-3 give 0.1 / 1.9 * 100, about 5.26. Totals within D0min of zero
        ' leave Diff at 0.
        Cationsum = 0.0#
        Anionsum = 0.0#
        mDissCationsum = 0.0#
        mDissAnionsum = 0.0#
        ' Nb1 ends group 2, so group 3 species count only when their Aqflag reaches Concval; Nb2
        ' ends group 3 and bounds the loop.
        Nb1 = Nn(1) + Nn(2)
        Nb2 = Nn(1) + Nn(2) + Nn(3)
        nx2 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        '.. Changed to Nn(3), from OSTI inconsistency in charge balance output. This was using totconc (adsnb).
        For j = 1 To Nb2
            charge = Spcz(j)
            '
            ' .. Not consider charges of DOM, HFO in mt problems. All charges lumped into ofe and caf.
            ' .. Not consider charges of permanently-charged surface species
            If j > Nb1 Then
                If Aqflag(j) < Concval Then GoTo skp
            End If
            ' Skips species whose name starts with "=" (character code 61), DOM and surface-layer
            ' codes, names ending "D" or "D(s)", and DOM species whose slot, the first two digits
            ' minus 11, is solid. These tests read Namn rather than the suffixed mNamnout.
            If AscW(Namn(j)) = 61 Then GoTo skp
            If Idy(j) > 16010000 And Idy(j) < 16999999 Or Idy(j) > 13010000 And Idy(j) < 13649999 Then GoTo skp
            If Idy(j) >= 1301 And Idy(j) <= 1364 Then GoTo skp
            If Microsoft.VisualBasic.Right(Namn(j), 1) = "D" Or Microsoft.VisualBasic.Right(Namn(j), 4) = "D(s)" Then GoTo skp
            If Idy(j) > 17010000 And Idy(j) < 22999999 Then
                index = CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Trim(Str(Idy(j))), 2)) - 11
                If SHM_HFAstate(index) = "Solid" Then
                    GoTo skp
                End If
            End If
            If charge > 0 Then
                Cationsum = Cationsum + charge * C(j)
            Else
                Anionsum = Anionsum - charge * C(j)
            End If
skp:    Next
        Diff = 0.0#
        If Math.Abs(Cationsum + Anionsum) > D0min Then
            Diff = Math.Abs((Anionsum - Cationsum) / (Anionsum + Cationsum))
        End If
        Diff = Diff * 100.0#
    End Sub

    ''' <summary>
    ''' Fills zconc(6..11) with the net charge, the sum of Spcz*C over groups 1 and 2, of each DOM
    ''' slot with a positive SC_Solcon; other slots stay 0. With Idom = 5, slot 6 covers codes
    ''' 17000001..17989998 and 1701..1799, and the other slots shift by (gb + 11). With Idom = 6
    ''' each slot has a fixed pair, e.g. slot 7 covers 13430001..13449998 and 1343..1344.
    ''' </summary>
    Sub SHM_Calczconc(ByRef zconc() As Double)
        Dim idbase As Integer
        Dim nb2 As Integer
        Dim j As Integer
        Dim id As Integer
        Dim gb As Integer
        nb2 = Nn(1) + Nn(2)
        For gb = 6 To 11
            zconc(gb) = 0.0#
            If SC_Solcon(gb) > 0 And Idom = 5 Then
                '.....humic acid group
                'Find solid fac groups
                idbase = (gb + 11) * 1000000
                id = (gb + 11) * 100 + 1
                For j = 1 To nb2
                    If Idy(j) > idbase And Idy(j) < _
                       idbase + 989999 Or Idy(j) >= id And _
                       Idy(j) < id + 99 Then zconc(gb) = zconc(gb) _
                               + Spcz(j) * C(j)
                Next
            ElseIf SC_Solcon(gb) > 0 And Idom = 6 Then
                If gb = 6 Then
                    idbase = 13410000
                    id = 1341
                ElseIf gb = 7 Then
                    idbase = 13430000
                    id = 1343
                ElseIf gb = 8 Then
                    idbase = 13510000
                    id = 1351
                ElseIf gb = 9 Then
                    idbase = 13530000
                    id = 1353
                ElseIf gb = 10 Then
                    idbase = 13610000
                    id = 1361
                ElseIf gb = 11 Then
                    idbase = 13630000
                    id = 1363
                End If
                For j = 1 To nb2
                    If Idy(j) > idbase And Idy(j) < _
                        idbase + 19999 Or Idy(j) >= id And _
                       Idy(j) <= id + 1 Then zconc(gb) = zconc(gb) + Spcz(j) * C(j) ' Dissolved + precipitate, Dissolved + biomass
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Computes the BLM value from the 127xxxx species in groups 1 and 2 and writes it to the BLM
    ''' sweep entries; BLM_FQoption chooses between the Q* formula and the scaled activity sum.
    ''' </summary>
    Public Sub BLM_CalcFQ()
        'This subroutine calculates Q* or bioavailable Cu*


        Dim sumf As Double
        Dim sumg As Double
        Dim sumcu As Double
        Dim j As Integer
        Dim iv As Integer
        Dim nb1 As Integer 'last aq species
        Dim i As Integer
        Dim nnl As Integer
        Dim alpha As Double

        Dim iiv As Integer
        nb1 = Nn(1) + Nn(2)
        nnl = Nnn
        ' Q* mode: the digits after 1270000, divided by 10, give a component code, e.g. 1273300
        ' gives 330. A species with Aqflag2 = 2 sets sumf to that component's activity and takes
        ' alpha and sumg from its stoichiometry row a(j,·); when several qualify, the last one's
        ' values are kept. The others add activity times 10^Gk1 to sumcu, with Systemph added to
        ' the exponent for component 330 under fixed pH.
        If BLM_FQoption = "Q*" Then
            For j = 1 To nb1
                If Idy(j) >= 1270000 And Idy(j) <= 1279999 Then
                    iv = (Idy(j) - 1270000) \ 10
                    iadyy(iv)
                    If Aqflag2(j) = 2 Then
                        sumf = 10 ^ (Gamma(Iady) + Gc(Iady))
                        iadxx(330)
                        alpha = a(j, Iadx)
                        sumg = 0
                        For i = 1 To nnl
                            If a(j, i) <> 0 And Idx(i) <> 127 And Idx(i) <> iv And Idx(i) <> 330 Then
                                sumg = sumg + a(j, i) * Gx(i)
                            End If
                        Next
                    Else
                        If iv <> 330 Or Fxdph <> "y" Then
                            sumcu = sumcu + 10 ^ (Gamma(Iady) + Gc(Iady)) * 10 ^ (Gk1(j))
                        Else
                            sumcu = sumcu + 10 ^ (Gamma(Iady) + Gc(Iady)) * 10 ^ (Gk1(j) + Systemph)
                        End If
                    End If
                End If
            Next
            ' Adding 1 keeps the denominator at 1 when no other 127xxxx species contributes, so
            ' the first term becomes minus log10(sumf). The result is that term plus alpha times
            ' minus Gx of component 330, minus sumg.
            sumcu = sumcu + 1
            iadxx(330)
            mBLM_FQ = -Math.Log10(sumf / sumcu) + alpha * -Gx(Iadx) - sumg

        Else
            For j = 1 To nb1
                If Idy(j) >= 1270000 And Idy(j) <= 1279999 Then

                    ' f mode sums the activities 10^(Gc + Gamma) of the 127xxxx species with
                    ' Aqflag2 = 2, then divides the sum by 1e-16.
                    sumf = 10 ^ (Gc(j) + Gamma(j)) 'include difference in activity coefficient
                    If Aqflag2(j) = 2 Then
                        sumg = sumg + sumf
                    End If
                End If
            Next
            mBLM_FQ = sumg / 0.0000000000000001
        End If

        ' Both BLM output names get the same value, whichever mode computed it.
        For iiv = 1 To Countess
            If Coname(iiv) = "f (BLM)" Or Coname(iiv) = "Q* (BLM)" Then
                Sweepvalue(iiv) = mBLM_FQ
            End If
        Next iiv
    End Sub



End Module
