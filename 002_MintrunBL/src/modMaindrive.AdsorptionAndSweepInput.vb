' Reads surface-adsorption settings and multi-problem or sweep settings from the sequential input
' on channel 1 into module-level arrays, and adds helpers that duplicate components per surface,
' load a component table from channel 3, offset identifiers per surface, and find positions in
' Idy. The reading routines take fields in a fixed order that must match the input layout, and the
' vmt flags choose which layout is read. ReadSweepInformation also writes column headers to
' channel 25 and may open channels 11 and 20. Position lookups scan the first Nn(1)+…+Nn(6)
' entries of Idy.
Option Strict Off
Option Explicit On
Partial Module modMaindrive


    Public Sub SC_ReadAdsorptionParam(ByRef vmt2 As Boolean, ByRef vmt21 As Boolean, ByRef vmt60 As Boolean, ByRef noadsfin As Integer)
        Dim inp(7) As String
        Dim nscann As Integer
        Dim sa, sb, c1, c2 As Double
        Dim idtq As Integer
        Dim nsads As Integer
        Dim idenl As Integer
        Dim adsshape As String
        Dim idwd As Integer


        ' Reading starts at surface 2, so entry 1 of SC_Iads and SC_Iabq must already be set
        ' before this call.
        For nscann = 2 To SC_Numads
            Input(1, SC_Iads(nscann))
            Input(1, SC_Iabq(nscann))
        Next nscann
        For nscann = 1 To SC_Numads
            If SC_Iads(nscann) > 0 Then
                ' Codes 71 and 72 fold to 7 and codes 73 to 78 fold to 9 before labelling, so they
                ' receive the Diffuse layer and One-pK Three-Plane labels.
                If SC_Iabq(nscann) = 71 Or SC_Iabq(nscann) = 72 Then SC_Iabq(nscann) = 7

                If SC_Iabq(nscann) = 73 Or SC_Iabq(nscann) = 74 Or SC_Iabq(nscann) = 75 Or SC_Iabq(nscann) = 76 Or SC_Iabq(nscann) = 77 Or SC_Iabq(nscann) = 78 Then SC_Iabq(nscann) = 9

                ' Only codes 50 and 60 also rewrite SC_Iads, to 5 and 6, which brings them under
                ' the capacitance checks further down. An unmatched code leaves its label unset.
                If SC_Iabq(nscann) = 50 Then
                    inp(nscann) = "Two-pK Basic Stern"
                    SC_Iads(nscann) = 5

                ElseIf SC_Iabq(nscann) = 6 Then
                    inp(nscann) = "Triple layer"

                ElseIf SC_Iabq(nscann) = 5 Then
                    inp(nscann) = "Constant capacitance"

                ElseIf SC_Iabq(nscann) = 60 Then
                    inp(nscann) = "Two-pK Three-Plane"
                    SC_Iads(nscann) = 6

                ElseIf SC_Iabq(nscann) = 7 Then
                    inp(nscann) = "Diffuse layer"

                ElseIf SC_Iabq(nscann) = 8 Then
                    inp(nscann) = "One-pK Basic Stern"

                ElseIf SC_Iabq(nscann) = 9 Then
                    inp(nscann) = "One-pK Three-Plane"

                ElseIf SC_Iabq(nscann) = 10 Then
                    inp(nscann) = "Non-electrostatic"

                ElseIf SC_Iabq(nscann) = 99 Then
                    inp(nscann) = "Fixed charge only"
                End If
            End If

        Next nscann

        ' The record layout depends on the flags, tested in order. With vmt2 False it has 9
        ' fields. With vmt2 but not vmt21, mAdabase and DL_IntWaterRatio are added. With vmt21 but
        ' not vmt60, DL_Counterionvalue and mCounterdabase are added as well. vmt60 or Vmt71 uses
        ' a separate layout.
        For nscann = 1 To SC_Numads
            If vmt2 = False Then
                Input(1, sa)
                Input(1, sb)
                Input(1, c1)
                Input(1, c2)
                Input(1, idtq)
                Input(1, SC_Shape(nscann))
                Input(1, SC_Radius(nscann))
                Input(1, SC_Ref1charge(nscann))
                Input(1, SC_Ref2charge(nscann))

            ElseIf vmt2 And vmt21 = False Then
                Input(1, sa)
                Input(1, sb)
                Input(1, c1)
                Input(1, c2)
                Input(1, idtq)
                Input(1, SC_Shape(nscann))
                Input(1, SC_Radius(nscann))
                Input(1, SC_Ref1charge(nscann))
                Input(1, SC_Ref2charge(nscann))
                Input(1, mAdabase(nscann))
                Input(1, DL_IntWaterRatio(nscann))

            ElseIf vmt21 And vmt60 = False Then
                Input(1, sa)
                Input(1, sb)
                Input(1, c1)
                Input(1, c2)
                Input(1, idtq)
                Input(1, SC_Shape(nscann))
                Input(1, SC_Radius(nscann))
                Input(1, SC_Ref1charge(nscann))
                Input(1, SC_Ref2charge(nscann))
                Input(1, mAdabase(nscann))
                Input(1, DL_IntWaterRatio(nscann))
                Input(1, DL_Counterionvalue(nscann))
                Input(1, mCounterdabase(nscann))

            ElseIf vmt60 Or Vmt71 Then
                ' This layout reads SC_Nosurfsites where the others read idtq, and it skips the
                ' reference charges and the water ratio.
                Input(1, sa)
                Input(1, sb)
                Input(1, c1)
                Input(1, c2)
                Input(1, SC_Nosurfsites(nscann))
                Input(1, SC_Shape(nscann))
                Input(1, SC_Radius(nscann))
                Input(1, mAdabase(nscann))
                ' Reading into idwd here only moves past this field, because idwd is reused by the
                ' loop below.
                Input(1, idwd)
                Input(1, DL_Counterionvalue(nscann))
                Input(1, mCounterdabase(nscann))

                If Vmt71 Then Input(1, adsshape)

                If Vmt73 Then
                    ' Up to three ids are read. Each positive id is kept in the slot matching its
                    ' read position, not packed together. For example, the reads 5, 0, 8 give
                    ' mNoExpComp=2, mExpComp(1)=5 and mExpComp(3)=8, and slot 2 keeps its old
                    ' value. SC_FhHioption is only ever set True here.
                    If adsshape = "Fh-Hi 2-site (in progress)" Or adsshape = "Fh-Hi 3-site (in progress)" Then
                        mNoExpComp(nscann) = 0
                        For idenl = 1 To 3 Step 1
                            Input(1, idwd)
                            If idwd > 0 Then
                                mNoExpComp(nscann) = mNoExpComp(nscann) + 1
                                mExpComp(idenl, nscann) = idwd
                                SC_FhHioption = True
                            End If
                        Next idenl

                        Input(1, mEdgeProc(nscann))
                        Input(1, mCornProc(nscann))
                    End If

                End If
            End If


            ' Runs once for each cylindrical surface, after that surface's SC_Radius has been
            ' read.
            If SC_Shape(nscann) = "Cylinder" Then
                SC_Besselk0()
                SC_Besselk1()
            End If

            SC_Solcon(nscann) = sa
            ' With mIsolidoption = 1 the solid concentration is divided by mLsratio, so sa=10 and
            ' mLsratio=2 store 5.
            If mIsolidoption = 1 Then
                SC_Solcon(nscann) = SC_Solcon(nscann) / mLsratio
            End If
            SC_Ssa(nscann) = sb
            SC_Cap1(nscann) = c1
            SC_Cap2(nscann) = c2
            ' Codes 0, 1 and 99 skip validation. On the first failure Ierr=4 is raised and the
            ' routine returns at once, so later surfaces and the finite-adsorption records stay
            ' unread.
            If SC_Iads(nscann) > 1 And SC_Iads(nscann) <> 99 Then
                If SC_Solcon(nscann) <= D0min Or SC_Ssa(nscann) <= D0min Then
                    Ierr = 4
                    Erreur()
                    Return
                ElseIf (SC_Iads(nscann) = 2 Or SC_Iads(nscann) = 3 Or SC_Iads(nscann) = 5 Or SC_Iads(nscann) = 6) And System.Math.Abs(SC_Cap1(nscann)) <= D0min Then
                    Ierr = 4
                    Erreur()
                    Return
                ElseIf (SC_Iads(nscann) = 3 Or SC_Iads(nscann) = 6) And System.Math.Abs(SC_Cap2(nscann)) <= D0min Then
                    Ierr = 4
                    Erreur()
                    Return
                End If
            End If
        Next nscann

        ' Each of the noadsfin entries has four fields. They are read only after every surface has
        ' passed the checks above.
        If SC_AdsorptionFiniteOption Then
            For nsads = 1 To noadsfin
                Input(1, SC_AdsorptionFiniteName(nsads))
                Input(1, SC_AdsorptionFiniteFirstComp(nsads))
                Input(1, SC_AdsorptionFiniteMolWt(nsads))
                Input(1, SC_AdsorptionFiniteNo(nsads))
            Next nsads
        End If

    End Sub

    ''' <summary>
    ''' Counts the entries 1 to 11 of DL_Counterionvalue that equal 1. For the second and every
    ''' later such surface, it appends copies of component j20 at new index j, and also of j21 when
    ''' Idom &lt;&gt; 6 and j21 &gt; 0. The copy's Idx is shifted by 2*(idp-1) and its prefix is
    ''' "(idp)". For example, idp=3 with Idx(j20)=100 gives Idx(j)=104 and the prefix "(3)".
    ''' </summary>
    Public Sub DL_DifDuplicateComponents(ByRef j As Integer, ByRef j20 As Integer, ByRef j21 As Integer, ByRef vmt21 As Boolean, ByRef comprefix() As String)
        Dim addelectron As Boolean

        Dim idp As Integer

        Dim nops As Integer

        nops = 0
        For idp = 1 To 11
            addelectron = False
            ' nops is counted before the skip test below, so a skipped surface still counts toward
            ' the "second or later" rule.
            If DL_Counterionvalue(idp) = 1 Then
                nops = nops + 1
            End If

            ' When idp is 6 or more, Idom is 6 and SC_Solcon is below 5e-15, the surface is
            ' skipped and gets no copies.
            If idp >= 6 And Idom = 6 And SC_Solcon(idp) < 5.0E-15 And addelectron = False Then
            ElseIf DL_Counterionvalue(idp) = 1 And nops > 1.5 Then
                j = j + 1
                Idx(j) = Idx(j20) + 2 * (idp - 1)
                comprefix(j) = "(" & Trim(Str(idp)) & ")"

                Gx(j) = Gx(j20)
                T(j) = T(j20)
                Reguess(j) = Reguess(j20)
                X(j) = X(j20)

                If Idom <> 6 And j21 > 0 Then
                    j = j + 1
                    Idx(j) = Idx(j21) + 2 * (idp - 1)
                    comprefix(j) = "(" & Trim(Str(idp)) & ")"

                    Gx(j) = Gx(j21)
                    T(j) = T(j21)
                    Reguess(j) = Reguess(j21)
                    X(j) = X(j21)
                End If
            End If
        Next idp

    End Sub

    Public Sub ReadSweepInformation(ByRef sdol As Object, ByRef sweno As Integer)
        Dim i As Integer
        Dim inplus(500) As String

        Dim nc As Integer

        Dim inout As Integer
        Dim idtqr As Integer

        Dim solname As String
        Dim text As String

        ' The sweep block is read only when sdol is a String equal to "MULTI / SWEEP" and mMulgen
        ' is non-empty and is neither "Only multi" nor "Irregular sweep".
        If TypeOf sdol Is String AndAlso (Len(mMulgen) <> 0 And mMulgen <> "Only multi" And mMulgen <> "Irregular sweep" And sdol = "MULTI / SWEEP") Then

            If mMulgen = "Titration/mixing" Or mMulgen = "Sweep - increment" Then
                Input(1, mNctitr)
                Input(1, mNprob)
                Input(1, mSweep)
                Input(1, mVolorigsolution)
                Input(1, mVoltitrant)
                Input(1, mTitrsecond)

                ' The count has already been taken from the file, but a sweep-increment forces it
                ' to 1, so only one index/total pair follows.
                If mMulgen = "Sweep - increment" Then mNctitr = 1

                For nc = 1 To mNctitr
                    Input(1, mIdxtitr(nc))
                    Input(1, mStotitr(nc))
                Next nc
                Input(1, mStartval)
                Input(1, mValinc)
            End If

            ' In this branch mNprob is not read here, so it must already be set. inplus holds at
            ' most 500 values, indices 1 to 500. Val parses the leading number of each line, so
            ' "1.5e-3" gives 0.0015.
            If mMulgen = "Sweep - no increment" Or mMulgen = "Evaporation" Then
                Input(1, sdol)
                If Vmt73 Then
                    Input(1, mSweep)
                    Input(1, mIdxtitr(1))
                End If

                If sdol = "Sweepvalues: (Total dissolved)" Then mOnlymultioption = "TD"

                For i = 1 To mNprob
                    Input(1, inplus(i))
                    mSweepva(i) = Val(inplus(i))
                Next i
            End If


        End If

        ' This block depends on mMprob and not on the block above. A "Diagram" or "Excel import
        ' parameters:" section is consumed first, and then the following tag is read into sdol.
        If Len(mMulgen) <> 0 And mMprob = 1 Then
            Input(1, sdol)
            If sdol = "Diagram" Then
                DI_Diagram = True
                Input(1, DI_Mode)
                Input(1, DI_Yaxis)
                Input(1, mDI_Nopoints)
                Input(1, mDI_Start)
                Input(1, mDI_Inc)
                Input(1, DI_Nocomp)
                For inout = 1 To DI_Nocomp
                    Input(1, DI_Compname(inout))
                Next inout
                Input(1, sdol)

                mDprob = 1
                DI_Readvalues()

                ' didata.out stays open on channel 11 after this routine returns.
                FileOpen(11, "didata.out", OpenMode.Output)
            ElseIf sdol = "Excel import parameters:" Then

                ' The Excel section holds a row count and two header fields, then four fields per
                ' row. All of them are read and thrown away.
                Input(1, inout)
                Input(1, solname)
                Input(1, text)
                For idtqr = 1 To inout
                    Input(1, solname)
                    Input(1, solname)
                    Input(1, solname)
                    Input(1, solname)
                Next idtqr
                Input(1, sdol)
            End If
            ' Countess is the number of output columns. Coname(1) names the swept quantity.
            Input(1, Countess)
            Input(1, Coname(1))
            If mMulgen = "Titration/mixing" Or mMulgen = "Sweep - increment" Then
                ' For activity sweeps the sign of mValinc flips once. It flips back for index 1 or
                ' 330 and flips again for a gas name. For example, 0.5 with index 330 and a "(g)"
                ' name goes to -0.5, then 0.5, then -0.5.
                If mSweep = "ACTIVITY" Then
                    mValinc = -mValinc
                    If mIdxtitr(1) = 1 Or mIdxtitr(1) = 330 Then
                        mValinc = -mValinc
                    End If
                    If Right(Coname(1), 3) = "(g)" Then mValinc = -mValinc

                End If
            End If
            WriteLine(25, sweno, Countess)
            ' The first matching case sets Cotype(1): a gas gives Partial pressure, a total
            ' concentration (not pH) or the TD option gives Total dissolved, Eh gives mV, and an
            ' activity or empty sweep for a name other than pH or pe gives Log Activity. A pH
            ' activity sweep matches none of these and gets " ".
            If Right(Coname(1), 3) = "(g)" Then
                Cotype(1) = "Partial pressure"
            ElseIf (mSweep = "TOTAL CONC" And Coname(1) <> "pH") Or mOnlymultioption = "TD" Then
                Cotype(1) = "Total dissolved"
            ElseIf Coname(1) = "Eh" Then
                Cotype(1) = "mV"
            ElseIf (mSweep = "ACTIVITY" Or mSweep = vbNullString) And (Coname(1) <> "pH") And (Coname(1) <> "pe") Then
                Cotype(1) = "Log Activity"
                mSweep = "ACTIVITY"
            End If
            If Cotype(1) = vbNullString Then Cotype(1) = " "
            Ermsg = "no"

            For nc = 2 To Countess
                Input(1, Coname(nc))
                Input(1, Cotype(nc))
            Next nc

            ' The channel 25 header is a line with sweno and Countess, then the names with "Error
            ' message?", then the types with a trailing " ", so both rows have the same number of
            ' columns.
            For nc = 1 To Countess
                Write(25, Coname(nc))
            Next nc

            Write(25, "Error message?")
            Print(25, vbCrLf)

            For nc = 1 To Countess
                Write(25, Cotype(nc))
            Next nc

            Write(25, " ")
            Print(25, vbCrLf)

            ' ReDim without Preserve resizes Sweepvalue to Countess and discards its previous
            ' values.
            ReDim Sweepvalue(Countess)

            If DI_Diagram Then
                ' The vmint2.out summary is written only in diagram mode, and sdol there holds the
                ' last tag read.
                FileOpen(20, "vmint2.out", OpenMode.Output)

                WriteLine(20, "This is a multi-problem / sweep file. Below is information on selected sweep results")
                WriteLine(20, "This file contains " & sweno & " problems")
                WriteLine(20, mMulgen, sdol, sdol, Coname(1))

                For nc = 2 To Countess
                    WriteLine(20, Coname(nc), Cotype(nc))
                Next nc

                FileClose(20)
            End If

        End If
        System.Array.Clear(inplus, 0, inplus.Length)
    End Sub

    ''' <summary>
    ''' Seek rewinds channel 3, then up to 600 six-field records are read. EOF is tested only before
    ''' each record, so a partial record fails inside Input. If the file is empty, componentnumber
    ''' keeps its incoming value. Every array needs room for as many records as are read.
    ''' </summary>
    Public Sub StoreComponentDatabase(ByRef componentnumber As Integer, ByRef compidyt() As Integer, ByRef compspcnam() As String, ByRef compspz() As Single, ByRef compspcdha() As Single, ByRef compspcdhb() As Single, ByRef compspcgfw() As Single)
        Dim j As Integer

        Seek(3, 1)

        For j = 1 To 600
            If EOF(3) Then Exit For

            Input(3, compidyt(j))
            Input(3, compspcnam(j))
            Input(3, compspz(j))
            Input(3, compspcdha(j))
            Input(3, compspcdhb(j))
            Input(3, compspcgfw(j))
            componentnumber = j
        Next
    End Sub

    ''' <summary>
    ''' For surfacecounter n from 2 to 5, idyt grows by 200000*(n-1) and ids from 1600 to 1620 grow
    ''' by 20*(n-1). Counters 7 to 11 offset idyt only when Idom is 5 or 6, and they shift ids from
    ''' 1341 to 1342 and from 1701 to 1705. Any other counter changes nothing. Only the first incmp
    ''' ids are touched.
    ''' </summary>
    Public Sub SC_Correctnumbers(ByRef idyt As Integer, ByRef incmp As Integer, ByRef surfacecounter As Integer, ByRef idt() As Integer)
        Dim ncomp As Integer

        If surfacecounter = 2 Then
            idyt = idyt + 200000
            For ncomp = 1 To incmp
                If idt(ncomp) >= 1600 And idt(ncomp) <= 1620 Then
                    idt(ncomp) = idt(ncomp) + 20
                End If
            Next ncomp
        ElseIf surfacecounter = 3 Then
            idyt = idyt + 400000
            For ncomp = 1 To incmp
                If idt(ncomp) >= 1600 And idt(ncomp) <= 1620 Then
                    idt(ncomp) = idt(ncomp) + 40
                End If
            Next ncomp
        ElseIf surfacecounter = 4 Then
            idyt = idyt + 600000
            For ncomp = 1 To incmp
                If idt(ncomp) >= 1600 And idt(ncomp) <= 1620 Then
                    idt(ncomp) = idt(ncomp) + 60
                End If
            Next ncomp
        ElseIf surfacecounter = 5 Then
            idyt = idyt + 800000
            For ncomp = 1 To incmp
                If idt(ncomp) >= 1600 And idt(ncomp) <= 1620 Then
                    idt(ncomp) = idt(ncomp) + 80
                End If
            Next ncomp
        ElseIf surfacecounter = 7 Then
            If Idom = 5 Then
                idyt = idyt + 1000000
            ElseIf Idom = 6 Then
                idyt = idyt + 20000
            End If

            For ncomp = 1 To incmp
                If idt(ncomp) >= 1341 And idt(ncomp) <= 1342 Then
                    idt(ncomp) = idt(ncomp) + 2
                End If
                If idt(ncomp) >= 1701 And idt(ncomp) <= 1705 Then
                    idt(ncomp) = idt(ncomp) + 100
                End If
            Next ncomp
        ElseIf surfacecounter = 8 Then
            If Idom = 5 Then
                idyt = idyt + 2000000
            ElseIf Idom = 6 Then
                idyt = idyt + 100000
            End If

            For ncomp = 1 To incmp
                If idt(ncomp) >= 1341 And idt(ncomp) <= 1342 Then
                    idt(ncomp) = idt(ncomp) + 10
                End If
                If idt(ncomp) >= 1701 And idt(ncomp) <= 1705 Then
                    idt(ncomp) = idt(ncomp) + 200
                End If
            Next ncomp
        ElseIf surfacecounter = 9 Then
            ' For example, counter 9 with Idom 6 turns idyt 1000 into 121000, idt 1341 into 1353
            ' and idt 1703 into 2003.
            If Idom = 5 Then
                idyt = idyt + 3000000
            ElseIf Idom = 6 Then
                idyt = idyt + 120000
            End If

            For ncomp = 1 To incmp
                If idt(ncomp) >= 1341 And idt(ncomp) <= 1342 Then
                    idt(ncomp) = idt(ncomp) + 12
                End If
                If idt(ncomp) >= 1701 And idt(ncomp) <= 1705 Then
                    idt(ncomp) = idt(ncomp) + 300
                End If
            Next ncomp
        ElseIf surfacecounter = 10 Then
            If Idom = 5 Then
                idyt = idyt + 4000000
            ElseIf Idom = 6 Then
                idyt = idyt + 200000
            End If

            For ncomp = 1 To incmp
                If idt(ncomp) >= 1341 And idt(ncomp) <= 1342 Then
                    idt(ncomp) = idt(ncomp) + 20
                End If
                If idt(ncomp) >= 1701 And idt(ncomp) <= 1705 Then
                    idt(ncomp) = idt(ncomp) + 400
                End If
            Next ncomp
        ElseIf surfacecounter = 11 Then
            If Idom = 5 Then
                idyt = idyt + 5000000
            ElseIf Idom = 6 Then
                idyt = idyt + 220000
            End If

            For ncomp = 1 To incmp
                If idt(ncomp) >= 1341 And idt(ncomp) <= 1342 Then
                    idt(ncomp) = idt(ncomp) + 22
                End If
                If idt(ncomp) >= 1701 And idt(ncomp) <= 1705 Then
                    idt(ncomp) = idt(ncomp) + 500
                End If
            Next ncomp
        End If
    End Sub

    ''' <summary>
    ''' The loop reuses the caller's i as its counter, so i is overwritten. j keeps the last, and so
    ''' highest, index whose Idy equals mIdxtitr(m). o becomes 1 when that component's name ends in
    ''' "(g)". An empty list returns i=0 and o=0.
    ''' </summary>
    Public Sub Titrate_Findcomp(ByRef i As Integer, ByRef m As Integer, ByRef o As Integer)
        Dim j As Integer
        Dim nlen As Integer

        o = 0
        nlen = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        If nlen < 1 Then
            i = 0
            Exit Sub
        End If

        For i = 1 To nlen
            If Idy(i) = mIdxtitr(m) Then j = i
        Next i
        ' When nothing matches, j is still 0 here, so Namn(0) is tested and i ends as 0.
        If Right(Namn(j), 3) = "(g)" Then
            o = 1
        End If

        i = j
    End Sub

    ''' <summary>
    ''' Scans backward from the end and stops at the first hit, so Iady gets the highest index whose
    ''' Idy equals idtt. It gets 0 when the list is empty or nothing matches.
    ''' </summary>
    Public Sub iadyy2(ByRef idtt As Integer)
        Dim locgot As Boolean
        Dim j As Integer
        Dim nlen As Integer
        nlen = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        If nlen < 1 Then
            Iady = 0
            Return
        End If

        locgot = False
        For j = nlen To 1 Step -1
            If Idy(j) = idtt Then
                locgot = True
                Exit For
            End If
        Next j

        If locgot = False Then
            Iady = 0
        Else
            Iady = j
        End If

    End Sub
End Module
