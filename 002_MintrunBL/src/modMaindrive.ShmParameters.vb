' Reads the parameter section of the input file already open on unit 1 into shared module arrays
' for the humic and fulvic binding model. Slots 6 to 11 of those arrays each hold one humic entry.
' When vmt60 is set, the section lists up to six entries, each naming its own database file.
' Otherwise a labelled layout names one, two or four database files, and the label text read first
' selects which. Each database is read on unit 15, then solid and dissolved entries may be merged
' into slots 6 and 7, and last the eight proton-site constants of each slot are derived.
Partial Module modMaindrive

    ''' <summary>
    ''' Unit 1 must be positioned at the start of the section, because every value is read in a
    ''' fixed order and one skipped read shifts all later ones. A database name of "no", including
    ''' the competing-ion name, sets Ierr = 14 and returns before later parameters are filled.
    ''' </summary>
    Public Sub SHM_ReadParam(ByRef cdabase As String, ByRef vmt2 As Boolean, ByRef vmt21 As Boolean, ByRef vmt30 As Boolean, ByRef vmt40 As Boolean, ByRef vmt60 As Boolean)
        Dim Concfa As Double, Concha As Double
        Dim Gamma As Double
        Dim DFAAcon As Double, DHAAcon As Double
        Dim konvalue As Double
        Dim DfaZeta(2) As Double
        Dim LogkA(11) As Double, LogkB(11) As Double
        Dim DeltaA(11) As Double, DeltaB(11) As Double
        Dim Dbname_faa As String, Dbname_haa As String
        Dim Dbname_dfa As String, Dbname_dha As String
        Dim K As Integer, Kk As Integer
        Dim Skiptext As String
        Dim Solkdfa(11) As Single
        Dim konindx As Integer
        Dim Name As Object
        ' The first field is kept in Name: the older layout compares it against its two header
        ' labels to decide how many database names follow.
        Input(1, Name)
        Dim Asphere As Double
        Dim Facalc As Short
        Dim Modetext As String, Comp_ion As String
        Dim Concbdfa As Single, Concbdha As Single
        Dim Flag1 As String
        'To set up the model parameters
        If vmt60 Then
            Input(1, Skiptext)
            Input(1, Modetext)
            ' Only the exact text "Suspension" selects suspension mode; any other text, including
            ' an empty field, gives "Aqueous".
            If Modetext = "Suspension" Then
                SHM_Mode = Modetext
            Else : SHM_Mode = "Aqueous"
            End If
            Input(1, Skiptext)
            Input(1, SHM_Nohumo)
            For K = 1 To SHM_Nohumo
                ' Entry K is stored at slot K + 5, so SHM_Nohumo = 3 fills slots 6, 7 and 8.
                konindx = K + 5
                Input(1, Skiptext)
                Input(1, SHM_HFAtype(konindx))
                Input(1, SHM_HFAstate(konindx))
                Input(1, SHM_Dbname(konindx))
                If SHM_Dbname(konindx) <> vbNullString Then
                    Call Dbnamecheck(SHM_Dbname(konindx), 0)
                End If
                Input(1, mAdabase(konindx))
                Input(1, DL_Counterionvalue(konindx))
                Input(1, mCounterdabase(konindx))
                Input(1, SC_Solcon(konindx))
            Next K
            ' Of this block only SHM_HStoC and SHM_Bulk are kept; each value read into Gamma
            ' overwrites the one before.
            Input(1, Skiptext)
            Input(1, Gamma)
            Input(1, Gamma)
            Input(1, SHM_HStoC)
            Input(1, Gamma)
            Input(1, SHM_Bulk)
            ' Facalc = 1 switches on the FA calculation and means four more values follow a label
            ' line.
            If Vmt70 = True Then
                Input(1, Facalc)
                If Facalc = 1 Then
                    SHM_FAcalc = True
                    Input(1, Skiptext)
                    Input(1, SHM_Beta)
                    Input(1, SHM_GammaV)
                    Input(1, SHM_Csolid)
                    Input(1, SHM_DHS0)
                End If
            End If
            ' Slots are read in order, and the first slot with an empty database name ends the
            ' loop, so entries after a gap are never loaded.
            For K = 6 To 11
                If SHM_Dbname(K) = vbNullString Then Exit For
                SC_Iads(K) = 5
                SC_Iabq(K) = 51
                SC_Ref1charge(K) = 0.0#
                SC_Ref2charge(K) = 0.0#
                ' A dissolved entry is given spherical geometry; every other state, Solid or
                ' Other, gets a plane.
                If SHM_HFAstate(K) = "Dissolved" Then
                    SC_Shape(K) = "Sphere"
                Else
                    SC_Shape(K) = "Plane"
                End If
                ' The database is read as alternating label and value fields; each Input into Name
                ' steps over a label, and the first two fields come before the site-density value.
                FileOpen(15, SHM_Dbname(K), OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
                Input(15, Name)
                Input(15, Name)
                Input(15, Solkdfa(K))
                Input(15, Name)
                ' The site concentration is the solid concentration times the site density from
                ' the database, for example 0.5 g/L times 4 gives 2.
                SHM_Sitconc(K) = SC_Solcon(K) * Solkdfa(K)
                Input(15, konvalue)
                SC_Cap1(K) = konvalue
                Input(15, Name)
                Input(15, SC_Radius(K))
                Input(15, Name)
                Input(15, Name)
                Input(15, Name)
                Input(15, Asphere)
                SC_Ssa(K) = Asphere
                Input(15, Name)
                Input(15, SHM_Gelfraction(K))
                Input(15, Name)
                Input(15, mConcb(K))
                Input(15, Name)
                Input(15, LogkA(K))
                Input(15, Name)
                Input(15, LogkB(K))
                Input(15, Name)
                Input(15, DeltaA(K))
                Input(15, Name)
                Input(15, DeltaB(K))
                Input(15, Name)
                Input(15, mLogkc(K))
                Input(15, Name)
                ' A nonempty field here means a competing-ion name follows; each database can
                ' overwrite Comp_ion, so the last one read decides it.
                If Len(Name) Then
                    Input(15, Comp_ion)
                End If
                FileClose(15)
            Next K
            ' The competing-ion name is checked once after all databases are read, and "no" aborts
            ' with Ierr = 14.
            Call Dbnamecheck(Comp_ion, 0)
            If Comp_ion = "no" Then Ierr = 14 : Exit Sub
            Call SHM_readshmsites(cdabase, Comp_ion)
        Else
            ' The two header labels differ only by trailing spaces: one space means FA and HA
            ' database names follow, two spaces means four names follow (FA, HA, dissolved FA,
            ' dissolved HA), and anything else means a single name.
            If Name = "SHM parameters read from: " Then
                Flag1 = "y"
                Input(1, Dbname_faa)
                Input(1, Dbname_haa)
            ElseIf Name = "SHM parameters read from:  " Then
                Flag1 = "y3"
                Input(1, Dbname_faa)
                Input(1, Dbname_haa)
                Input(1, Dbname_dfa)
                Input(1, Dbname_dha)
            Else
                Flag1 = "n"
                Input(1, Dbname_faa)
            End If
            Input(1, Name)
            ' This label gives a combined total that goes wholly into slot 6; any of the other
            ' branches keeps the concentrations separate.
            If Name = "Total fulvic and humic acid (g/L)" Then
                Input(1, Concfa)
                Input(1, Concha)
                SC_Solcon(6) = Concfa + Concha
            ElseIf Flag1 = "n" Then
                Input(1, Concfa)
                ' With mIsolidoption = 1 the concentrations are divided by mLsratio, for example
                ' 20 divided by a ratio of 10 gives 2.
                If mIsolidoption = 1 Then Concfa = Concfa / mLsratio
                SC_Solcon(6) = Concfa
            ElseIf Flag1 = "y" Then
                Input(1, Concfa)
                Input(1, Concha)
                If mIsolidoption = 1 Then Concfa = Concfa / mLsratio : Concha = Concha / mLsratio
                SC_Solcon(6) = Concfa
                SC_Solcon(7) = Concha
            ElseIf Flag1 = "y3" Then
                Input(1, SHM_Faconc)
                Input(1, DFAAcon)
                Input(1, SHM_Haconc)
                Input(1, DHAAcon)
                ' When the dissolved FA value is not above the total FA, the part of FA above the
                ' dissolved amount, less 0.001 percent of the total, moves to HA. With SHM_Faconc
                ' = 10 and DFAAcon = 4, DfaZeta(1) = 6 - 0.0001 = 5.9999, leaving FA at 4.0001 and
                ' adding 5.9999 to HA.
                If DFAAcon > SHM_Faconc Then
                    DfaZeta(1) = 0.0#
                Else
                    DfaZeta(1) = (SHM_Faconc - DFAAcon) - (SHM_Faconc * 0.00001)
                    SHM_Faconc = CSng(SHM_Faconc - DfaZeta(1))
                    SHM_Haconc = CSng(DfaZeta(1) + SHM_Haconc)
                End If
                If mIsolidoption = 1 Then
                    SHM_Faconc = CSng(SHM_Faconc / mLsratio)
                    DFAAcon = DFAAcon / mLsratio
                    SHM_Haconc = CSng(SHM_Haconc / mLsratio)
                    DHAAcon = DHAAcon / mLsratio
                End If
                ' In the four-database layout, slots 6 and 7 take the dissolved FA and HA values,
                ' while the totals stay in SHM_Faconc and SHM_Haconc.
                SC_Solcon(6) = DFAAcon
                SC_Solcon(7) = DHAAcon
            End If
            ' One database name per slot in use is read, after a label line: one, two or four
            ' names depending on the layout.
            If vmt2 Then
                If Flag1 = "n" Then
                    Input(1, Name)
                    Input(1, mAdabase(6))
                ElseIf Flag1 = "y" Then
                    Input(1, Name)
                    Input(1, mAdabase(6))
                    Input(1, mAdabase(7))
                ElseIf Flag1 = "y3" Then
                    Input(1, Name)
                    Input(1, mAdabase(6))
                    Input(1, mAdabase(7))
                    Input(1, mAdabase(8))
                    Input(1, mAdabase(9))
                End If
            End If
            If vmt21 Then
                Input(1, Name)
                If Flag1 = "n" Then
                    ' A file with the "Counterion information" label lists values and then
                    ' database names. Without that label, a nonzero counter-ion value gets
                    ' gthum.cdb in Rundirectory2 as its database.
                    If Name = "Counterion information" Then
                        Input(1, DL_Counterionvalue(6))
                        Input(1, mCounterdabase(6))
                    Else
                        Input(1, DL_Counterionvalue(6))
                        If DL_Counterionvalue(6) <> 0 Then mCounterdabase(6) = Rundirectory2 + "\gthum.cdb"
                    End If
                ElseIf Flag1 = "y" Then
                    If Name = "Counterion information" Then
                        Input(1, DL_Counterionvalue(6))
                        Input(1, DL_Counterionvalue(7))
                        Input(1, mCounterdabase(6))
                        Input(1, mCounterdabase(7))
                    Else
                        Input(1, DL_Counterionvalue(6))
                        Input(1, DL_Counterionvalue(7))
                        If DL_Counterionvalue(6) <> 0 Then mCounterdabase(6) = Rundirectory2 + "\gthum.cdb"
                        If DL_Counterionvalue(7) <> 0 Then mCounterdabase(7) = Rundirectory2 + "\gthum.cdb"
                    End If
                ElseIf Flag1 = "y3" Then
                    If Name = "Counterion information" Then
                        Input(1, DL_Counterionvalue(6))
                        Input(1, DL_Counterionvalue(7))
                        Input(1, DL_Counterionvalue(8))
                        Input(1, DL_Counterionvalue(9))
                        Input(1, mCounterdabase(6))
                        Input(1, mCounterdabase(7))
                        Input(1, mCounterdabase(8))
                        Input(1, mCounterdabase(9))
                    End If
                End If
                ' Missing names fall back in a chain: HA uses the FA database, and the dissolved
                ' HA entry uses the HA one.
                If Dbname_haa = vbNullString Then Dbname_haa = Dbname_faa
                If Dbname_dha = vbNullString Then Dbname_dha = Dbname_haa
                If Dbname_faa <> vbNullString Then Call Dbnamecheck(Dbname_faa, 0)
                If Dbname_haa <> vbNullString Then Call Dbnamecheck(Dbname_haa, 0)
                If Dbname_dfa <> vbNullString Then Call Dbnamecheck(Dbname_dfa, 0)
                If Dbname_dha <> vbNullString Then Call Dbnamecheck(Dbname_dha, 0)
                For K = 6 To 9
                    ' Without a dissolved FA database the loop stops after slot 7, so the one- and
                    ' two-database layouts load only slots 6 and 7.
                    If K = 8 And Dbname_dfa = vbNullString Then Exit For
                    SC_Iads(K) = 5
                    SC_Iabq(K) = 51
                    SC_Ref1charge(K) = 0.0#
                    SC_Ref2charge(K) = 0.0#
                    SC_Shape(K) = "Sphere"
                    If K = 6 Then
                        If Dbname_faa = "no" Then Ierr = 14 : Exit Sub
                        FileOpen(15, Dbname_faa, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
                    ElseIf K = 7 Then
                        If Dbname_haa = "no" Then Ierr = 14 : Exit Sub
                        FileOpen(15, Dbname_haa, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
                    ElseIf K = 8 Then
                        If Dbname_dfa = "no" Then Ierr = 14 : Exit Sub
                        FileOpen(15, Dbname_dfa, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
                    ElseIf K = 9 Then
                        If Dbname_dha = "no" Then Ierr = 14 : Exit Sub
                        FileOpen(15, Dbname_dha, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
                    End If
                    Input(15, Name)
                    Input(15, Name)
                    Input(15, Solkdfa(K))
                    Input(15, Name)
                    ' Slot 6 sets SHM_Sitconcfa from SC_Solcon(6); every later slot writes
                    ' SHM_Sitconcha from SC_Solcon(7), so the last slot read sets it.
                    If K = 6 Then
                        SHM_Sitconcfa = CSng(SC_Solcon(6) * Solkdfa(K))
                    Else : SHM_Sitconcha = CSng(SC_Solcon(7) * Solkdfa(K))
                    End If
                    Input(15, konvalue)
                    SC_Cap1(K) = konvalue
                    Input(15, Name)
                    Input(15, SC_Radius(K))
                    Input(15, Name)
                    Input(15, Name)
                    Input(15, Name)
                    Input(15, Asphere)
                    SC_Ssa(K) = Asphere
                    Input(15, Name)
                    Input(15, SHM_Gelfraction(K))
                    ' The per-slot value at this position goes to separate variables here:
                    ' mConcbfa, mConcbha, or locals for the dissolved entries.
                    If K = 6 Then
                        Input(15, Name)
                        Input(15, mConcbfa)
                    ElseIf K = 7 Then
                        Input(15, Name)
                        Input(15, mConcbha)
                    ElseIf K = 8 Then
                        Input(15, Name)
                        Input(15, Concbdfa)
                    ElseIf K = 9 Then
                        Input(15, Name)
                        Input(15, Concbdha)
                    End If
                    Input(15, Name)
                    Input(15, LogkA(K))
                    Input(15, Name)
                    Input(15, LogkB(K))
                    Input(15, Name)
                    Input(15, DeltaA(K))
                    Input(15, Name)
                    Input(15, DeltaB(K))
                    ' Slot 6 stores its constant in mLogkcf and all other slots in mLogkch, so the
                    ' last slot read leaves its value there.
                    If K = 6 Then
                        Input(15, Name)
                        Input(15, mLogkcf)
                    Else
                        Input(15, Name)
                        Input(15, mLogkch)
                    End If
                    Input(15, Name)
                    If Len(Name) Then Input(15, Comp_ion)
                    FileClose(15)
                Next K
                Call Dbnamecheck(Comp_ion, 0)
                If Comp_ion = "no" Then Ierr = 14 : Exit Sub
                'SUB READ_SHMSITES IS CALLED TO READ FA AND HA SITES INFORMATION
                Call SHM_readshmsites(cdabase, Comp_ion)
                ' The counter-ion accumulation block is optional. When its label is absent, the
                ' field just read is the label that comes before the model mode.
                Input(1, Name)
                If Name = "Counter-ion accumulation mode" Then
                    Input(1, DL_Counteracc)
                    Input(1, Name)
                End If
                Input(1, SHM_Mode)
            End If
            ' The first heterogeneity index is read only after this label, but the second is read
            ' in every older-layout file.
            If Name = "Model mode and heterogeneity indices" Then
                Input(1, mLk2ind(1))
            End If
            Input(1, mLk2ind(2))
            ' Three further fields are read and stepped over when vmt30 is set.
            If vmt30 Then
                Input(1, Name)
                Input(1, Name)
                Input(1, Name)
            End If
        End If
        ' The merge runs only in suspension mode with SHM_Bulk = 2 and slot 6 not marked "Other".
        ' It collapses the listed entries into slot 6 (all solid material) and slot 7 (all
        ' dissolved material).
        If SHM_Mode = "Suspension" And SHM_Bulk = 2 And Not (SHM_HFAstate(6) = "Other") Then
            For K = 1 To SHM_Nohumo
                konindx = K + 5
                ' Each index records the slot whose type and state match, and the last match wins.
                ' An index is left unchanged when no entry matches.
                If SHM_HFAtype(konindx) = "Fulvic acid" And SHM_HFAstate(konindx) = "Solid" Then
                    mSfa = konindx
                End If
                If SHM_HFAtype(konindx) = "Fulvic acid" And SHM_HFAstate(konindx) = "Dissolved" Then
                    mDfa = konindx
                End If
                If SHM_HFAtype(konindx) = "Humic acid" And SHM_HFAstate(konindx) = "Solid" Then
                    mSha = konindx
                End If
                If SHM_HFAtype(konindx) = "Humic acid" And SHM_HFAstate(konindx) = "Dissolved" Then
                    mDha = konindx
                End If
            Next K
            ' The dissolved-to-solid FA ratio is updated only when solid FA has a positive
            ' concentration, which avoids dividing by zero.
            If SC_Solcon(mSfa) > 0.0# Then
                SHM_DissFArat = SC_Solcon(mDfa) / SC_Solcon(mSfa)
            End If
            ' The weights are the shares of site concentration, for example solid FA 2 and solid
            ' HA 6 give 0.25 and 0.75. The properties of slots 6 and 7 below are averages using
            ' these weights, so radii of 1 and 2 give 1.75.
            mfFAinSolidHS = SHM_Sitconc(mSfa) / (SHM_Sitconc(mSfa) + SHM_Sitconc(mSha))
            mfHAinSolidHS = SHM_Sitconc(mSha) / (SHM_Sitconc(mSfa) + SHM_Sitconc(mSha))
            'based on earlier calculation of water content:
            'concentration of total adsorbed humic in solid phase:
            SHM_Sitconca(6) = SHM_Sitconc(mSha) / (1.0# + (mConcb(mSha) * 0.01)) + SHM_Sitconc(mSfa) / (1.0# + (mConcb(mSfa) * 0.01))
            SHM_Sitconc(6) = SHM_Sitconc(mSha) + SHM_Sitconc(mSfa)
            SC_Solcon(6) = SC_Solcon(mSha) + SC_Solcon(mSfa)
            'based on earlier calculation of water content:
            'concentration of total adsorbed humic in liquid phase:
            SHM_Sitconca(7) = SHM_Sitconc(mDha) / (1.0# + (mConcb(mDha) * 0.01)) + SHM_Sitconc(mDfa) / (1.0# + (mConcb(mDfa) * 0.01))
            SC_Solcon(7) = SC_Solcon(mDha) + SC_Solcon(mDfa)
            mfFAinDissolvedHS = SHM_Sitconc(mDfa) / (SHM_Sitconc(mDfa) + SHM_Sitconc(mDha))
            mfHAinDissolvedHS = SHM_Sitconc(mDha) / (SHM_Sitconc(mDfa) + SHM_Sitconc(mDha))
            SHM_Sitconc(7) = SHM_Sitconc(mDha) + SHM_Sitconc(mDfa)
            SC_Radius(6) = mfFAinSolidHS * SC_Radius(mSfa) + mfHAinSolidHS * SC_Radius(mSha)
            SC_Cap1(6) = mfFAinSolidHS * SC_Cap1(mSfa) + mfHAinSolidHS * SC_Cap1(mSha)
            SC_Ssa(6) = mfFAinSolidHS * SC_Ssa(mSfa) + mfHAinSolidHS * SC_Ssa(mSha)
            mConcb(6) = mfFAinSolidHS * mConcb(mSfa) + mfHAinSolidHS * mConcb(mSha)
            LogkA(6) = mfFAinSolidHS * LogkA(mSfa) + mfHAinSolidHS * LogkA(mSha)
            LogkB(6) = mfFAinSolidHS * LogkB(mSfa) + mfHAinSolidHS * LogkB(mSha)
            DeltaA(6) = mfFAinSolidHS * DeltaA(mSfa) + mfHAinSolidHS * DeltaA(mSha)
            DeltaB(6) = mfFAinSolidHS * DeltaB(mSfa) + mfHAinSolidHS * DeltaB(mSha)
            SC_Radius(7) = mfFAinDissolvedHS * SC_Radius(mDfa) + mfHAinDissolvedHS * SC_Radius(mDha)
            SC_Cap1(7) = mfFAinDissolvedHS * SC_Cap1(mDfa) + mfHAinDissolvedHS * SC_Cap1(mDha)
            SC_Ssa(7) = mfFAinDissolvedHS * SC_Ssa(mDfa) + mfHAinDissolvedHS * SC_Ssa(mDha)
            mConcb(7) = mfFAinDissolvedHS * mConcb(mDfa) + mfHAinDissolvedHS * mConcb(mDha)
            LogkA(7) = mfFAinDissolvedHS * LogkA(mDfa) + mfHAinDissolvedHS * LogkA(mDha)
            LogkB(7) = mfFAinDissolvedHS * LogkB(mDfa) + mfHAinDissolvedHS * LogkB(mDha)
            DeltaA(7) = mfFAinDissolvedHS * DeltaA(mDfa) + mfHAinDissolvedHS * DeltaA(mDha)
            DeltaB(7) = mfFAinDissolvedHS * DeltaB(mDfa) + mfHAinDissolvedHS * DeltaB(mDha)

            ' Source slots 8 and above are emptied once their values have been merged. Slots 6 and
            ' 7 are not cleared here because they now hold the merged results.
            If mDfa >= 8 Then SC_Solcon(mDfa) = 0.0# : SHM_Sitconc(mDfa) = 0.0#
            If mDha >= 8 Then SC_Solcon(mDha) = 0.0# : SHM_Sitconc(mDha) = 0.0#
            ' After the merge, the rest of the program sees exactly two entries: humic solid in
            ' slot 6 and fulvic dissolved in slot 7. Slot 7 inherits counter-ion data from the
            ' dissolved FA entry, and slot 6's database comes from the solid HA entry.
            SHM_Nohumo = 2
            SC_Shape(7) = "Sphere"
            SC_Shape(6) = "Plane"
            mCounterdabase(7) = mCounterdabase(mDfa)
            DL_Counterionvalue(7) = DL_Counterionvalue(mDfa)
            mAdabase(6) = mAdabase(mSha)
            mAdabase(7) = mAdabase(mDfa)
            If mDfa >= 8 Then mAdabase(mDfa) = vbNullString
            If mDha >= 8 Then mAdabase(mDha) = vbNullString
            SHM_HFAstate(6) = "Solid"
            SHM_HFAstate(7) = "Dissolved"
            SHM_HFAtype(7) = "Fulvic acid"
            SHM_HFAtype(6) = "Humic acid"
            If mDha >= 8 Then SHM_HFAstate(mDha) = vbNullString : SHM_HFAtype(mDha) = vbNullString
            If mDfa >= 8 Then SHM_HFAstate(mDfa) = vbNullString : SHM_HFAtype(mDfa) = vbNullString
        End If
        ' All six slots are processed whether or not they are in use. Unused slots take values
        ' derived from whatever their LogkA and DeltaA hold.
        For K = 6 To 11
            For Kk = 1 To 4
                ' The four proton-site constants are spread evenly around the median LogkA. (2*Kk
                ' - 5)/6 gives -0.5, -1/6, +1/6 and +0.5 for Kk = 1 to 4. With LogkA = 3 and
                ' DeltaA = 3 this yields 4.5, 3.5, 2.5 and 1.5.
                mLogkfa(Kk, K) = CSng(LogkA(K) - (DeltaA(K) * (2 * Kk - 5) / 6.0#))
            Next Kk
            For Kk = 5 To 8
                If mConcb(K) > 0.0# Then
                    ' Sites 5 to 8 use the same symmetric spread around LogkB. They are set only
                    ' when mConcb is positive, so with no value there the earlier entries in
                    ' mLogkfa are kept.
                    mLogkfa(Kk, K) = CSng(LogkB(K) - (DeltaB(K) * (2 * Kk - 13) / 6.0#))
                End If
            Next Kk
        Next K
    End Sub

End Module
