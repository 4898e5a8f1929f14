' Prepares each sub-problem of a multi-problem run and builds the humic surface-site species.
' Titrate reads mMulgen and mSweep to pick one of four modes: irregular sweep (values read from
' unit 1), activity sweep, total-concentration sweep or titration/mixing, and evaporation. Each
' mode rewrites the shared solver arrays T, Gk, Gx, X, SC_Solcon and C. Problem 1 records
' reference values that later problems scale from, so sub-problems must run in rising Iprob order.
' SHM_readshmsites reads a site-set file and passes the set names to SHM_searchcomp, which looks
' up component numbers on unit 3. SHM_HSsiteident, SHM_Monosurf and SHM_Bisurf then expand a
' surface species into its per-site variants.
Partial Module modMaindrive

    Public Sub Titrate(ByRef i As Integer, ByRef j As Integer, ByRef pdinitial As Integer)
        Dim f, g As Double
        Dim isaver As Integer
        Dim statec As Integer
        Dim statech As Integer
        Dim opp As Integer
        Dim m As Integer
        Dim n As Integer
        Dim p As Integer
        Dim q As Integer
        Dim ii As Integer
        Dim jj As Integer
        Dim z As Double
        Dim xx As Integer

        ' On the first problem of an irregular sweep or evaporation run, the totals and the Idx
        ' order are copied, and evaporation rebuilds its first-problem totals from this copy.
        If (Iprob = 1 And (mMulgen = "Irregular sweep" Or mMulgen = "Evaporation")) Then
            ReDim mTorig(Nnn)
            mTorigIdx = Idx.Clone()
            For ii = 1 To Nnn
                mTorig(ii) = T(ii)
            Next ii
        End If
        ' Each of the 120 slots with a positive saved total, while Tttorigflag is at least 1, is
        ' copied back into T and marked as dissolved. The saved value is then cleared so that it
        ' is restored only once.
        For n = 1 To 120
            If (Tttorig(n) > 0.0 And Tttorigflag >= 1) Then
                T(n) = Tttorig(n)
                If (Tttorigflag = 1) Then Tdissolved(n) = "y"
                If (Tttorigflag = 2) Then Tdissolved(n) = "t"
                Tttorig(n) = 0.0
                Tttorigflag = 1
            End If
        Next n

        ' One value is read from unit 1 per titrated item per problem, in mIdxtitr order, so the
        ' read position stays in step only if mNctitr matches the file. A temperature item (type 2)
        ' takes effect as its value is read, before the other items: prep resets the log K they set.
        If (mMulgen = "Irregular sweep") Then
            Dim zvalues(mNctitr) As Double
            For isaver = 1 To mNctitr
                Input(1, z)
                zvalues(isaver) = z
                If (mTyptitr(isaver) = 2) Then
                    ' z is read in Celsius. The log K go back to those prep saved (Gk_Orig of Idom 6 by
                    ' its shift), then prep corrects them and sets the activity constants at the new
                    ' temperature; mGk2, which each pass starts from, takes the aqueous ones.
                    TempK = CSng(z + 273.16#)
                    For ii = Nn(1) + 1 To UBound(mGkold)
                        Gk(ii) = mGkold(ii)
                        If Idom = 6 Then Gk_Orig(ii) = Gk_Orig(ii) + Dh(ii) * Vh
                    Next ii
                    Vh = ((298.16 - TempK) / (298.16 * TempK * Vhc * Rj * 0.001))
                    Call prep()
                    For ii = Nn(1) + 1 To Nn(1) + Nn(2)
                        mGk2(ii) = Gk(ii)
                    Next ii
                End If
            Next isaver
            ' The second pass applies the stored values only after any temperature change, so each
            ' item works against the log K that prep has already set. j is the column of the
            ' item's Idx code, or 0 if iadxx finds none.
            For isaver = 1 To mNctitr
                Call iadxx(mIdxtitr(isaver))
                j = Iadx
                Call Titrate_Findcomp(i, isaver, 0)
                z = zvalues(isaver)


                ' Types 1 and 10 are handled even when there is no column. The ElseIf branches
                ' further down (DOC and site concentrations, type 3) run only when j is 0 and the
                ' type is neither 1 nor 10.
                If (j <> 0 Or mTyptitr(isaver) = 1 Or mTyptitr(isaver) = 10) Then

                    If (mTyptitr(isaver) = 6 Or mTyptitr(isaver) = 11 Or mTyptitr(isaver) = 8 Or mTyptitr(isaver) = 10) Then
                        If (mTyptitr(isaver) = 8) Then
                            ' z over 1000 is scaled by 5040.24 / TempK. At TempK = 298.16, z =
                            ' 591.6 gives Gx of about -10.
                            Gx(j) = -z * 5040.24 / (1000.0! * TempK)
                        End If
                        If (mTyptitr(isaver) = 10) Then
                            ' Type 10 uses log10(z), so z must be positive. The CO2 (g) entry gets
                            ' log10(z) as its log pressure, and the species with code 3301403 gets
                            ' 18.149 minus that.
                            Call iadyy(3301403)
                            ii = Iady
                            Gk(ii) = 18.149 - Log10(z)
                            For jj = 1 To Gascount
                                If (Gasp_id(jj) = "CO2 (g)") Then Gaspress(jj) = Log10(z)
                            Next jj
                        Else
                            ' For type 6, z = 7 gives Gx = -7, X = 1E-7 and Gk(i) = 7; type 11 gives the
                            ' opposite signs; type 8 keeps its Gx (-pe) from above and gets Gk(i) = pe.
                            If (mTyptitr(isaver) = 6) Then
                                Gx(j) = -1.0 * z
                            ElseIf (mTyptitr(isaver) = 11) Then
                                Gx(j) = z
                            End If
                            X(j) = 10 ^ Gx(j)
                            Gk(i) = -Gx(j)
                        End If


                    ElseIf (mTyptitr(isaver) = 4 Or mTyptitr(isaver) = 5 Or mTyptitr(isaver) = 19 Or mTyptitr(isaver) = 29 Or mTyptitr(isaver) = 39 Or mTyptitr(isaver) = 49 Or mTyptitr(isaver) = 59) Then

                        ' For these types, z replaces the column total directly.
                        T(j) = z

                    ElseIf (mTyptitr(isaver) = 1) Then

                        ' The last dissolved fulvic slot and the last dissolved humic slot among 6
                        ' to 11 are used. statec and statech stay 0 if no slot matches.
                        For xx = 6 To 11
                            If (SHM_HFAtype(xx) = "Fulvic acid" And SHM_HFAstate(xx) = "Dissolved") Then statec = xx
                            If (SHM_HFAtype(xx) = "Humic acid" And SHM_HFAstate(xx) = "Dissolved") Then statech = xx
                        Next xx

                        ' Problem 1 stores each DOC amount per unit of z, so later problems keep
                        ' DOC proportional to z; z must be nonzero here. For example, SC_Solcon 10
                        ' at z = 2 stores 5, a later z = 3 gives 15, and mF1811 = 15 / 10 = 1.5.
                        If (Iprob = 1) Then

                            If (statec > 0) Then mFsc6 = SC_Solcon(statec) / z
                            If (statech > 0) Then mFsc7 = SC_Solcon(statech) / z
                            If (statec > 0) Then
                                mF1711 = SC_Solcon(statec)
                            Else
                                mF1711 = SC_Solcon(statech)
                            End If

                        Else

                            If (statec > 0) Then
                                SC_Solcon(statec) = z * mFsc6
                            End If
                            If (statech > 0) Then
                                SC_Solcon(statech) = z * mFsc7
                            End If
                            If (statec > 0) Then mF1811 = SC_Solcon(statec) / mF1711 Else mF1811 = SC_Solcon(statech) / mF1711
                            If (statec > 0) Then Call SHM_IrSweep_DOC(statec)
                            If (statech > 0) Then Call SHM_IrSweep_DOC(statech)

                        End If

                        ' In aqueous mode the component total also follows z.
                        If (SHM_Mode = "Aqueous") Then
                            T(j) = z
                        End If
                    End If


                ElseIf (mTyptitr(isaver) = 60 Or mTyptitr(isaver) = 70 Or mTyptitr(isaver) = 80 Or mTyptitr(isaver) = 90 Or mTyptitr(isaver) = 100 Or mTyptitr(isaver) = 110) Then
                    ' Types 60 to 110 select slots 6 to 11 by their tens. Problem 1 stores z as
                    ' the reference for the slot's acid type. Later problems put the ratio to that
                    ' reference in mF1811 before calling SHM_IrSweep_DOC.
                    statec = CInt(mTyptitr(isaver) / 10.0#)
                    If (Iprob = 1) Then
                        SC_Solcon(statec) = z
                        If (SHM_HFAtype(statec) = "Fulvic acid") Then mF1712 = z
                        If (SHM_HFAtype(statec) = "Humic acid") Then mF1713 = z
                    Else
                        SC_Solcon(statec) = z
                        If (SHM_HFAtype(statec) = "Fulvic acid") Then mF1811 = SC_Solcon(statec) / mF1712
                        If (SHM_HFAtype(statec) = "Humic acid") Then mF1811 = SC_Solcon(statec) / mF1713
                        Call SHM_IrSweep_DOC(statec)
                    End If


                ElseIf (mTyptitr(isaver) = 17 Or mTyptitr(isaver) = 27 Or mTyptitr(isaver) = 37 Or mTyptitr(isaver) = 47 Or mTyptitr(isaver) = 57) Then
                    ' Integer division maps types 17 to 57 onto slots 1 to 5. mF1611 is a single
                    ' reference shared by all of them, so it holds the last such item read in
                    ' problem 1.
                    statec = mTyptitr(isaver) \ 10
                    If (Iprob = 1) Then
                        SC_Solcon(statec) = z
                        mF1611 = SC_Solcon(statec)
                    Else
                        SC_Solcon(statec) = z
                        mF1811 = SC_Solcon(statec) / mF1611
                        Call SC_IrSweep(statec)
                    End If


                ElseIf (mTyptitr(isaver) = 3) Then
                    ' Type 3 stores z in Fions, narrowed to Single.
                    Fions = CSng(z)


                End If
            Next isaver


        ElseIf (mSweep = "ACTIVITY" And (mMulgen = "Sweep - increment" Or mMulgen = "Sweep - no increment")) Then
            Call iadxx(mIdxtitr(1))
            j = Iadx
            Call Titrate_Findcomp(i, 1, opp)
            ' For a gas swept by value, its log pressure moves by the step between problems, with
            ' the sign reversed for a no-increment sweep. For example, values 3.5 then 4.0 lower
            ' Gaspress by 0.5 with increment and raise it by 0.5 without.
            If (opp = 1 And Iprob > 1) Then
                f = mUvalue(Iprob) - mUvalue(Iprob - 1)
                If (mMulgen = "Sweep - no increment") Then f = -f
                For m = 1 To Gascount
                    If (Gasp_id(m) = Namn(i)) Then Gaspress(m) = Gaspress(m) - f
                Next m
            End If
            If (j <> 0) Then
                Gx(j) = -1.0# * mUvalue(Iprob)
                X(j) = 10 ^ Gx(j)
            End If
            ' Both sweeps apply the value itself (for pH, 9 gives pH 9); a no-increment gas value is
            ' its log pressure, so the gas takes log K - log P as from its type-3 line.
            If (opp = 1 And mMulgen = "Sweep - no increment") Then Gk(i) = mStartval + mStartval2 - mUvalue(Iprob) Else Gk(i) = mUvalue(Iprob)
            ' Aqflag values above zero advance by mValinc from the second problem on.
            If (Aqflag(i) > 0.0 And Iprob > 1) Then Aqflag(i) = Aqflag(i) + mValinc
            ' For a two-axis diagram on a pass with pdinitial = 1, the second-axis component is
            ' fixed from mDvalue(mDprob). Gx takes the value itself and Gk its negative, which is
            ' the opposite sign to the first axis.
            If (DI_Diagram = True And pdinitial = 1) Then
                Call iadxx(mDI_Compid)
                j = Iadx
                Call iadyy(mDI_Compid)
                q = Iady
                If (j <> 0) Then
                    Gx(j) = mDvalue(mDprob)
                    X(j) = 10 ^ Gx(j)
                End If
                Gk(q) = -1.0# * mDvalue(mDprob)
            End If


        ElseIf ((mSweep = "TOTAL CONC" And (mMulgen = "Sweep - increment" Or mMulgen = "Sweep - no increment")) Or (mMulgen = "Titration/mixing")) Then

            ' And binds tighter than Or, so the base volume becomes the current volume from
            ' problem 2 on, or from problem 3 on when mTitrsecond is 1. Each addition thus dilutes
            ' the previous mixture: 100 + 10 gives 110, then 110 + 10 gives 120.
            If (Iprob > 1.5 And mTitrsecond = 0 Or Iprob > 2.5 And mTitrsecond = 1) Then mVolorigsolution = Volpresent

            If (mMulgen = "Titration/mixing") Then
                If (mTitrsecond = 1 And Iprob = 1) Then
                    Exit Sub
                End If
                Volpresent = mVolorigsolution + mVoltitrant
                ' Totals scale by original over present volume, for example 100 / 110 ≈ 0.909. The
                ' listed Idx codes are set to 1E-16 instead of being diluted.
                For j = 1 To Nnn
                    If (Idx(j) = 1703 Or Idx(j) = 1705 Or Idx(j) = 1799 Or Idx(j) = 1803 Or Idx(j) = 1805 Or Idx(j) = 1601 Or Idx(j) = 1602 Or Idx(j) = 1603 Or Idx(j) = 1621 Or Idx(j) = 1622 Or Idx(j) = 1623) Then
                        T(j) = 1.0E-16
                    Else
                        T(j) = T(j) * mVolorigsolution / Volpresent
                    End If
                Next j
                If (Idom = 5 Or Idom = 6) Then
                    For j = 6 To 11
                        If (SC_Solcon(j) > 0.0) Then SC_Solcon(j) = SC_Solcon(j) * mVolorigsolution / Volpresent
                    Next j
                End If
                For j = 1 To SC_Numads
                    SC_Solcon(j) = SC_Solcon(j) * mVolorigsolution / Volpresent
                Next j
                ' p to q spans the fourth block of components, whose C values dilute by the same
                ' factor.
                p = Nn(1) + Nn(2) + Nn(3) + 1
                q = Nn(1) + Nn(2) + Nn(3) + Nn(4)
                For j = p To q
                    C(j) = C(j) * mVolorigsolution / Volpresent
                Next j
            End If


            If (mMulgen = "Sweep - increment" Or mMulgen = "Sweep - no increment") Then
                Call iadxx(mIdxtitr(1))
                j = Iadx
                Call Titrate_Findcomp(i, 1, opp)
                If (j <> 0) Then
                    ' g, the ratio of new to old total, must be taken before T(j) is overwritten.
                    ' It is set only for Idom 5 or 6 and scales the site totals below.
                    If (Idom = 5 Or Idom = 6) Then
                        g = mUvalue(Iprob) / T(j)
                    End If
                    T(j) = mUvalue(Iprob)
                ElseIf (Coname(1) = "f (BLM)" Or Coname(1) = "Q* (BLM)") Then
                    ' Without a column, an f (BLM) sweep puts value times 1E-16 on each entry
                    ' marked "t". A Q* (BLM) sweep moves mGk2 of species with Aqflag2 = 2 with the
                    ' swept value, keeping the problem-1 offset: Gk 5 with a first value of 2
                    ' gives offset 3, so a value of 2.5 gives 5.5.
                    If Coname(1) = "f (BLM)" Then
                        For m = 1 To Nnn
                            If (Tdissolved(m) = "t") Then T(m) = mUvalue(Iprob) * 1.0E-16
                        Next m
                    Else
                        For m = 1 To Nn(1) + Nn(2)
                            If (Aqflag2(m) = 2) Then
                                If (Iprob = 1) Then
                                    mGkdiff = Gk(m) - mUvalue(1)
                                Else
                                    mGk2(m) = mUvalue(Iprob) - mGkdiff
                                End If
                            End If
                        Next m
                    End If
                End If
                ' When the swept total has code 1700 or 1340, the related site totals and
                ' concentrations scale by the same ratio; for example, 2E-5 to 3E-5 gives g = 1.5.
                ' Codes 1811 to 1879 are scaled only when SC_Solcon(7) is positive.
                If (mIdxtitr(1) = 1700 And Iprob >= 2) Then
                    For m = 1711 To 1779
                        Call iadxx(m)
                        If (Iadx > 0) Then T(Iadx) = g * T(Iadx)
                    Next m
                    If (SC_Solcon(7) > 0.0) Then
                        For m = 1811 To 1879
                            Call iadxx(m)
                            If (Iadx > 0) Then T(Iadx) = g * T(Iadx)
                        Next m
                    End If
                    SHM_Sitconcfa = g * SHM_Sitconcfa
                    SHM_Sitconcha = g * SHM_Sitconcha
                    SC_Solcon(6) = g * SC_Solcon(6)
                    SC_Solcon(7) = g * SC_Solcon(7)
                ElseIf (mIdxtitr(1) = 1340 And Iprob >= 2) Then
                    For m = 1341 To 1359
                        Call iadxx(m)
                        If (Iadx > 0) Then T(Iadx) = g * T(Iadx)
                    Next m
                    SC_Solcon(6) = g * SC_Solcon(6)
                    SC_Solcon(7) = g * SC_Solcon(7)
                End If


            Else

                ' Each titrant component adds its stock concentration times added volume over
                ' present volume, scaled by mUvalue(1). For example, stock 0.01 with 10 of 110 and
                ' z = 1 adds about 9.1E-4.
                z = mUvalue(1)
                For m = 1 To mNctitr
                    Call iadxx(mIdxtitr(m))
                    j = Iadx
                    T(j) = T(j) + z * mStotitr(m) * mVoltitrant / Volpresent
                Next m
            End If


        ElseIf (mMulgen = "Evaporation") Then

            ' The first sub-problem takes mTorig times the factor; later ones scale the totals in
            ' place by the ratio of successive factors, as SC_Solcon and C (no originals) are, so
            ' the factors stay absolute. For example, factors 2 then 3 give a second-problem step of
            ' 1.5 and an overall factor of 3. The previous factor must not be zero.
            For j = 1 To Nnn
                If (Idx(j) = 1703 Or Idx(j) = 1705 Or Idx(j) = 1799 Or Idx(j) = 1803 Or Idx(j) = 1805 Or Idx(j) = 1601 Or Idx(j) = 1602 Or Idx(j) = 1603 Or Idx(j) = 1621 Or Idx(j) = 1622 Or Idx(j) = 1623) Then
                    T(j) = 1.0E-16
                ElseIf (Iprob = 1) Then
                    T(j) = mTorig(j) * mUvalue(Iprob)
                Else
                    ' Here the columns are in the order solid's AqTransform left (fixed ones last), not
                    ' mTorig's, so the totals are scaled in place like SC_Solcon and C below.
                    T(j) = T(j) * (mUvalue(Iprob) / mUvalue(Iprob - 1))
                End If
            Next j
            ' Only positive site concentrations are scaled: slots 6 to 11 for Idom 5 or 6, then
            ' slots 1 to SC_Numads.
            If (Idom = 5 Or Idom = 6) Then
                For j = 6 To 11
                    If (Iprob = 1) Then
                        If (SC_Solcon(j) > 0.0) Then SC_Solcon(j) = SC_Solcon(j) * mUvalue(Iprob)
                    Else
                        If (SC_Solcon(j) > 0.0) Then SC_Solcon(j) = SC_Solcon(j) * (mUvalue(Iprob) / mUvalue(Iprob - 1))
                    End If
                Next j
            End If
            For j = 1 To SC_Numads
                If (Iprob = 1) Then
                    If (SC_Solcon(j) > 0.0) Then SC_Solcon(j) = SC_Solcon(j) * mUvalue(Iprob)
                Else
                    If (SC_Solcon(j) > 0.0) Then SC_Solcon(j) = SC_Solcon(j) * (mUvalue(Iprob) / mUvalue(Iprob - 1))
                End If
            Next j
            p = Nn(1) + Nn(2) + Nn(3) + 1
            q = Nn(1) + Nn(2) + Nn(3) + Nn(4)
            For j = p To q
                If (Iprob = 1) Then
                    C(j) = C(j) * mUvalue(Iprob)
                Else
                    C(j) = C(j) * (mUvalue(Iprob) / mUvalue(Iprob - 1))
                End If
            Next j


        End If

    End Sub

    ''' <summary>
    ''' Unit 16 is read in a fixed order. First comes the number of sets; then, for each set, its
    ''' name, its mono-, bi- and tridentate counts, and its site numbers (one, two or three per
    ''' entry); then the heterogeneity count and its fractions. setname has indices 0 to 10, so at
    ''' most 10 sets fit. The names go to SHM_searchcomp after the file closes.
    ''' </summary>
    Public Sub SHM_readshmsites(ByRef cdabase As String, ByRef sitedabase As String)
        Dim ii As Integer
        Dim noset As Integer
        Dim setname(10) As String

        FileOpen(16, sitedabase, OpenMode.Input)

        Input(16, mNumsetsi)

        For noset = 1 To mNumsetsi
            Input(16, setname(noset))
            Input(16, mMonos(noset))
            Input(16, mBinos(noset))
            Input(16, mTrinos(noset))
            For ii = 1 To mMonos(noset)
                Input(16, mMonsite(noset, ii))
            Next ii
            For ii = 1 To mBinos(noset)
                Input(16, mBidsite1(noset, ii))
                Input(16, mBidsite2(noset, ii))
            Next ii
            For ii = 1 To mTrinos(noset)
                Input(16, mTrisite1(noset, ii))
                Input(16, mTrisite2(noset, ii))
                Input(16, mTrisite3(noset, ii))
            Next ii
        Next noset

        Input(16, SHM_Hetsitei)
        For ii = 1 To SHM_Hetsitei
            Input(16, mSitefraction(ii))
        Next ii

        FileClose(16)

        Call SHM_searchcomp(cdabase, setname)

    End Sub

    ''' <summary>
    ''' Set 1 is not looked up. For each later set, unit 3, which must already be open, is rewound
    ''' and read six fields per record until the trimmed name equals the set name, the file ends, or
    ''' 400 records pass. mComno keeps the number of the last record read, which is the match only
    ''' if the name was found.
    ''' </summary>
    Public Sub SHM_searchcomp(ByRef cdabase As String, ByRef sitename() As String)
        Dim found As Integer
        Dim noset As Integer
        Dim compno As Integer
        Dim compname As String
        Dim compgfw As Single
        Dim compdha As Single
        Dim compdhb As Single
        Dim compcharge As Single


        ' mNumsetsi is an Integer, so this returns when there are fewer than two sets.
        If mNumsetsi < 1.5 Then Exit Sub

        Seek(3, 1)
        For noset = 2 To mNumsetsi
            found = 1
            Do
                Input(3, compno)
                Input(3, compname)
                Input(3, compcharge)
                Input(3, compdha)
                Input(3, compdhb)
                Input(3, compgfw)
                mComno(noset) = compno
                If Trim(compname) = sitename(noset) Then Exit Do
                If EOF(3) Then Exit Do
                found = found + 1
                If found > 400 Then Exit Do
            Loop
            Seek(3, 1)
        Next noset

    End Sub

    ''' <summary>
    ''' Gives a monodentate surface species one of its site variants. It adds that site's log K to
    ''' Gk(i) and rewrites idt(2) and Idy(i) for the variant.
    ''' </summary>
    Public Sub SHM_Monosurf(ByRef hetsiteb As Integer, ByRef i As Integer, ByRef idyt As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef idt() As Integer)
        Dim icharge As Integer

        ' icharge is the hundreds above 1700 in idt(2). For example, 1912 gives Int(2.12) * 100 =
        ' 200, which selects column 8 of mLogkfa below; values outside 0 to 500 leave Gk
        ' unchanged.
        icharge = CInt(Int((idt(2) - 1700) / 100) * 100)
        ' r10 runs over four groups of four sites: hetsiteb is the group and r100 the position
        ' within it. For example, r10 = 6 gives group 2, position 2.
        If (r10 < 4.5#) Then
            r100 = r10
            hetsiteb = 1
        ElseIf (r10 < 8.5#) Then
            r100 = r10 - 4
            hetsiteb = 2
        ElseIf (r10 < 12.5#) Then
            r100 = r10 - 8
            hetsiteb = 3
        Else
            r100 = r10 - 12
            hetsiteb = 4
        End If

        If (icharge = 0) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 6)
        ElseIf (icharge = 100) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 7)
        ElseIf (icharge = 200) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 8)
        ElseIf (icharge = 300) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 9)
        ElseIf (icharge = 400) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 10)
        ElseIf (icharge = 500) Then
            Gk(i) = Gk(i) + mLogkfa(r100, 11)
        End If

        ' idtu is not local and is set only on the first r10 of each group, so calls must come in
        ' rising r10 within a group. For example, r10 = 6 after r10 = 5, with icharge 0, gives
        ' idt(2) = 1730 + 2 = 1732.
        If (r10 = 1) Then
            idtu = 1710 + icharge
        ElseIf (r10 = 5) Then
            idtu = 1730 + icharge
        ElseIf (r10 = 9) Then
            idtu = 1750 + icharge
        ElseIf (r10 = 13) Then
            idtu = 1770 + icharge
        End If

        idt(2) = idtu + r100
        Idy(i) = idyt + r10

    End Sub

    ''' <summary>
    ''' The bidentate counterpart of SHM_Monosurf. Its groups are mBinos(nosetsi) long, and each
    ''' variant binds the two sites of pair r100.
    ''' </summary>
    Public Sub SHM_Bisurf(ByRef hetsiteb As Integer, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer)
        Dim n As Integer
        Dim m As Integer
        Dim v As Integer
        Dim icharge As Integer

        icharge = CInt(Int((idt(2) - 1700) / 100) * 100)
        ' On the first variant, the stoichiometry and id arrays shift up one place from index 3,
        ' making room for the second site; later calls rely on that widening having been done.
        If (r10 = 1) Then
            incmp = incmp + 1
            For n = incmp To 4 Step -1
                at(n) = at(n - 1)
                idt(n) = idt(n - 1)
            Next n
        End If
        at(2) = 1.0#
        at(3) = 1.0#
        ' m, n and v are the first r10 of groups 2 to 4. For example, with mBinos 6, r10 = 8 gives
        ' group 2, position 2.
        m = mBinos(nosetsi) + 1
        n = 2 * mBinos(nosetsi) + 1
        v = 3 * mBinos(nosetsi) + 1
        If (r10 < m) Then
            r100 = r10
            hetsiteb = 1
        ElseIf (r10 < n) Then
            r100 = r10 - mBinos(nosetsi)
            hetsiteb = 2
        ElseIf (r10 < v) Then
            r100 = r10 - 2 * mBinos(nosetsi)
            hetsiteb = 3
        Else
            r100 = r10 - 3 * mBinos(nosetsi)
            hetsiteb = 4
        End If
        If (r10 = 1) Then
            idtu = 1710 + icharge
        ElseIf (r10 = mBinos(nosetsi) + 1) Then
            idtu = 1730 + icharge
        ElseIf (r10 = 2 * mBinos(nosetsi) + 1) Then
            idtu = 1750 + icharge
        ElseIf (r10 = 3 * mBinos(nosetsi) + 1) Then
            idtu = 1770 + icharge
        End If

        ' The log K of both sites in the pair are added, taken from the same charge column of
        ' mLogkfa.
        If (icharge = 0) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 6) + mLogkfa(mBidsite2(nosetsi, r100), 6)
        ElseIf (icharge = 100) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 7) + mLogkfa(mBidsite2(nosetsi, r100), 7)
        ElseIf (icharge = 200) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 8) + mLogkfa(mBidsite2(nosetsi, r100), 8)
        ElseIf (icharge = 300) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 9) + mLogkfa(mBidsite2(nosetsi, r100), 9)
        ElseIf (icharge = 400) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 10) + mLogkfa(mBidsite2(nosetsi, r100), 10)
        ElseIf (icharge = 500) Then
            Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100), 11) + mLogkfa(mBidsite2(nosetsi, r100), 11)
        End If

        idt(2) = idtu + mBidsite1(nosetsi, r100)
        idt(3) = idtu + mBidsite2(nosetsi, r100)
        Idy(i) = idyt + r10

    End Sub

    ''' <summary>
    ''' Sets how many site variants a species expands into, from its first stoichiometry.
    ''' Monodentate gives 4, or 4 per heterogeneity site when mLk2ind(1) is nonzero. Bidentate gives
    ''' mBinos(1), scaled the same way. Other values leave r1, mono and bide unchanged.
    ''' </summary>
    Public Sub SHM_HSsiteident(ByRef bide As String, ByRef mono As String, ByRef r1 As Integer, ByRef at() As Single)

        If (at(2) = 1) Then
            If (mLk2ind(1) = 0) Then
                r1 = 4
            Else
                r1 = SHM_Hetsitei * 4
            End If
            mono = "ys"
        ElseIf (at(2) = 2) Then
            If (mLk2ind(1) = 0) Then
                r1 = mBinos(1)
            Else
                r1 = SHM_Hetsitei * mBinos(1)
            End If
            bide = "ys"
        End If

    End Sub

End Module
