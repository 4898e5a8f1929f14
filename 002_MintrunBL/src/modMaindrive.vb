' Drives a run of problems read from input files: maind reads each problem and prepares first
' guesses. It then repeats activity, solid-phase, correction and solve steps until the solution
' converges, and writes the results. init resets the shared state before inputt reads a problem,
' so it must run first. Control passes through the shared error code Ierr and the string flags
' nxt, done, Action and Converged. An error inside the iteration jumps back to the top of the
' problem loop, where Ierr decides whether to stop or read another problem.
Partial Module modMaindrive

    ' ********************************************
    '   Variable declarations for module modMaindrive
    ' ********************************************

    Private mAddHA As Boolean
    Private mAdabase(11) As String
    Private mBidsite1(10, 12) As Integer
    Private mBidsite2(10, 12) As Integer
    Private mBinos(10) As Integer
    Private mCalledfromintype As Boolean
    Private mComno(10) As Integer
    Private mConcb(11) As Double
    Private mConcbfa As Single
    Private mConcbha As Single
    Private mCounterdabase(11) As String
    Private mCornProc(6) As Double
    Private mDet As Integer
    Private mDfa As Integer
    Private mDha As Integer
    Private mDI_Compid As Integer
    Private mDI_Nopoints As Integer
    Private mDI_Start As Double
    Private mDI_Inc As Double
    ''' <summary>
    ''' Values of 2 or more make maind skip prep and stop it from saving Gk into mGk2 on the first
    ''' pass.
    ''' </summary>
    Private mDprob As Integer
    Private mDvalue() As Double
    Private mEdgeProc(6) As Double
    Private mExpComp(3, 6) As Integer
    Private mfFAinSolidHS As Double
    Private mfHAinSolidHS As Double
    Private mfHAinDissolvedHS As Double
    Private mfFAinDissolvedHS As Double
    Private mGkdiff As Double
    ''' <summary>
    ''' Saved copy of the Gk vector; it is resized to Nn(1)+Nn(2) on every pass, and after the first
    ''' pass it is copied back over Gk.
    ''' </summary>
    Private mGk2() As Double
    Private mGkold() As Double
    Private mIcharg As Integer
    Private mIconflct(20) As Integer
    ''' <summary>
    ''' Set to 1 on a pass where dummycmp was called, which also makes that pass call actvty; it is
    ''' cleared at the start of every pass.
    ''' </summary>
    Private mIdumcmp As Integer
    Private mIdxtitr(40) As Integer
    Private mIrsweepv(,) As Double
    Private mIsogfw(10) As Double
    Private mIsolidoption As Integer
    ''' <summary>
    ''' When positive after a problem is solved, the next pass of the outer loop calls nxtprb
    ''' instead of reading a new problem.
    ''' </summary>
    Private mIsweep As Integer
    Private mLk2 As Single
    Private mLk2ind(2) As Integer
    Private mLogkc(11) As Double
    Private mLogkcf As Single
    Private mLogkch As Single
    Private mLogkfa(9, 11) As Single
    Private mLsratio As Single
    Private mMonos(10) As Integer
    Private mMonsite(10, 8) As Integer
    ''' <summary>
    ''' Counts problems started in this run; maind resets it to zero on each call.
    ''' </summary>
    Private mMprob As Integer
    Private mMulgen As String
    Private mNctitr As Integer
    Private mND_concsites(14) As Double
    Private mNoExpComp(6) As Integer
    Private mNprob As Integer
    Private mNumsetsi As Integer
    Private mOnlymultioption As String
    Private mSfa As Integer
    Private mSha As Integer
    Private mSitefraction(4) As Single
    Private mStartval As Double
    Private mStartval2 As Double
    Private mStotitr(11) As Double
    Private mSweep As String
    Private mSweepva(500) As Double
    Private mTitrsecond As Integer
    Private mTorig() As Double
    Private mTorigIdx() As Integer
    Private mTrinos(10) As Integer
    Private mTrisite1(10, 16) As Integer
    Private mTrisite2(10, 16) As Integer
    Private mTrisite3(10, 16) As Integer
    Private mTyptitr(40) As Integer
    Private mUvalue() As Double
    Private mUvalue2() As Double
    Private mValinc As Double
    Private mVoltitrant As Double
    Private mVolorigsolution As Double


    Private mFsc6 As Double
    Private mFsc7 As Double
    Private mF140 As Double
    Private mF1611 As Double
    Private mF1711 As Double
    Private mF1712 As Double
    Private mF1713 As Double
    Private mF1811 As Double

    Private siteno As Integer
    Private idtu As Integer

    ' ********************************************
    '   Subroutine and Function code for module modMaindrive
    ' ********************************************

    Public Sub maind()


        '_____________________________________________________________________
        ' Section: Declarations
        Dim storedcount As Integer

        Dim j As Integer
        Dim n As Integer
        Dim m As Integer
        Dim nxt As String = "y"
        Dim done As String = "n"

        Dim varciter As Integer

        ' Run-wide counters and option flags are reset once here; per-problem state is reset later
        ' by init.
        mMprob = 0
        Ierr = 0
        mStartval2 = 0.0
        mDprob = 0
        DI_Diagram = False
        Cotype(1) = Nothing
        DL_PermanentSurf = False
        DL_PermanentInt = False
        DL_Diffuse = False
        Isooption = "Activity"


        If Transportoption = True Then
            ' Only one value is read from unit 27, which is closed straight away; Transprob
            ' becomes that stored count plus one, so a stored 4 gives 5.
            FileOpen(27, Rundirectory2 & "\tranprob.dat", OpenMode.Input)
            Input(27, storedcount)
            Transprob = storedcount + 1
            FileClose(27)
        End If  '***********************************************************

10:
        ' Label 10 sits just before this loop, so a GoTo 10 from the iteration leaves both loops
        ' and re-enters here with Ierr set. Codes 1 to 7 and 14 end the run, and codes above 7
        ' other than 13 force a new problem to be read. Code 13 keeps nxt as it is, so a sweep can
        ' continue.
        Do
            '  Loop back here for new problems in same input file.

            If ((Ierr > 0 And Ierr <= 7) Or (Ierr = 14)) Then Exit Do

            'LOOP BACK FOR NEW PROBLEM.  LOOP STARTS HERE
            If (Ierr > 7 And Ierr <> 13) Then nxt = "y"
            Lastime = "n"
            ' nxt is y when a new problem is read from input, and n when the current problem
            ' continues through nxtprb.
            If (nxt = "y") Then

                '_____________________________________________________________________
                ' Section: Set initial flags and values for new problem.

                Iprob = 1
                mMprob = mMprob + 1
                ' Detout is switched on only as the second problem starts, and only when mDet is
                ' 1.
                If (mMprob = 2 And mDet = 1) Then Detout = 1
                Array.Clear(Aqflag2, 0, Aqflag2.Length)
                K1 = 0

                '_____________________________________________________________________
                ' Call Section: Call INIT to initialize vectors and matrices.

                init()


                ' inputt must follow init, because init clears Ierr and the arrays that inputt
                ' fills; a done of y returned here ends the run.
                inputt(done)

                ' For cases including both charge optimization and general trace
                ' metal sorption, inhibit charge optimization
                ' after trace metals are added to the database.

                If (Chargeoption = True And Nn(4) + Nn(5) > 0) Then
                    Chargeoptimized = False
                    SkipChargeopt = True
                Else
                    SkipChargeopt = False
                End If


                ' Terminates run if Ierr <> 0 or this is last problem.

                If (Ierr <> 0) Then Exit Do
                If (done = "y") Then Exit Do
            Else
                ' Code 13 is cleared so the step can proceed. If nxtprb returns done as y, done is
                ' reset so the run does not stop, and the loop starts over by reading a new
                ' problem.
                If (Ierr = 13) Then Ierr = 0

                nxtprb(done)


                Chargeoptimized = False

                If (done = "y") Then
                    nxt = "y"
                    done = "n"
                    Continue Do
                End If
            End If

            ' prep and guess run only when Iprob is 1, which the new-problem branch sets.
            If (Iprob = 1) Then
                '_____________________________________________________________________
                ' Section: Additional preparations for problem solution

                'Always call prep unless readgrid was called by calling program
                If (mDprob < 2) Then prep()


                '_____________________________________________________________________
                ' Call Section: GUESS
                ' Call subprogram GUESS to set up initial guesses for the iteration.

                guess()
            End If


            ' solve equations and apply solid phase constraints.
            ' iterate until valid solution is found

            If (Ierr = 0) Then
                Do
                    mIdumcmp = 0
                    m = Nxf + Netgain

                    ' Store solution concentrations from previous iteration for
                    ' calculating convergence later.
                    If ((Action = "precipitated") And (m = Nnn)) Then ' 1267
                        n = UBound(mGk2)
                        dummycmp(mGk2)
                        mIdumcmp = 1
                    End If

                    n = Nn(1) + Nn(2)

                    ' ReDim Preserve keeps existing entries when the size changes; for example,
                    ' Nn(1)=5 and Nn(2)=3 give indexes up to 8.
                    ReDim Preserve mGk2(n)
                    For j = 1 To n
                        ' Only the very first pass of a problem read from input, with mDprob below
                        ' 2, saves Gk. Every other pass overwrites Gk with the saved values.
                        If ((Iter = 0) And (Iprob = 1) And (mDprob < 2)) Then
                            mGk2(j) = Gk(j)
                        Else
                            Gk(j) = mGk2(j)
                        End If
                    Next j

                    ' Refine first guess using Newton's method.
                    If ((Iter = 0) And (Iprob = 1)) Then prep2()


                    'Solve equations and apply solid phase constraints.
                    'Iterate until valid solution is found

                    activh2o()

                    '_____________________________________________________________________
                    ' Call Section: Solid

                    solid()


                    ' If an error is encountered during any of the above, jump to beginning of the iteration.
                    If (Ierr <> 0) Then GoTo 10


                    '_____________________________________________________________________
                    ' Call Section: kcorr

                    kcorr2()


                    If mIdumcmp = 1 Then
                        '_____________________________________________________________________
                        ' Call Section: Actvty

                        actvty()

                    End If


                    '_____________________________________________________________________
                    ' Call Section: Solve
                    solve()

                    '_____________________________________________________________________
                    ' Call Section: Solidx
                    solidx()

                    'If an error is encountered during any of the above, jump to beginning of the iteration.
                    If (Ierr <> 0) Then GoTo 10
                    ' K1 counts passes through this loop and is reset when a new problem starts.
                    K1 = K1 + 1
                    If (Converged = "n") Then
                        ' Without convergence, the fixing method steps from 1 to 2 to 3, then
                        ' stays at 3 on further passes.
                        If (Fix_mthd = 1) Then
                            Fix_mthd = 2
                        ElseIf (Fix_mthd = 2) Then
                            Fix_mthd = 3
                        End If
                    Else
                        ' A converged pass still repeats, clearing Chargeoptimized, while the
                        ' trimmed Action is not finished. After that, one more pass is forced when
                        ' charge optimization applies with trace metal sorption and has not yet
                        ' been done. Otherwise the loop ends.
                        If (Trim(Action) <> "finished") And (varciter = 0) Then
                            Chargeoptimized = False
                        Else
                            If (((Chargeoption = True) And ((Nn(4) + Nn(5)) > 0)) And (Chargeoptimized = False)) Then
                                SkipChargeopt = False
                            Else
                                Exit Do
                            End If
                        End If
                    End If
                Loop

                ' Lastime is y only while the output routines run; it goes back to n at the top of
                ' the next problem pass.
                Lastime = "y"
                outcmp()
                outspc()
                outpc()

                State = "both"

                iap()

                ' A sweep keeps the current problem, so the next outer pass goes to nxtprb instead
                ' of inputt.
                If (mIsweep > 0) Then nxt = "n"


                ' Units 2 and 3 are closed after each solved problem.
                FileClose(2)
                FileClose(3)
            End If

        Loop     ' End of "DO" loop at very beginning of subprogram MAIN.

    End Sub

    ''' <summary>
    ''' Resets shared solver state before each problem is read. Counters and flags go to zero or
    ''' False, arrays are cleared in place, and a few values get fixed starting values: Tis 4,
    ''' Systemph 7 and Cnv_fact 10.
    ''' </summary>
    Public Sub init()
        '--------------------
        ' purpose: initialize all fields in the common block

        Fix_mthd = 1
        Array.Clear(mLk2ind, 0, mLk2ind.Length)
        Array.Clear(Nn, 0, Nn.Length)
        Nnn = 0
        Xmu = 0.0
        Tis = CSng(4.0)
        Nopen = 0
        Imin = 0
        SC_Numads = 0
        Systemph = CSng(7.0)
        Sentfromprocedure = Nothing
        SHM_FAxist = False
        SHM_HAxist = False
        Array.Clear(SC_Iads, 0, SC_Iads.Length)
        Array.Clear(SC_Iabq, 0, SC_Iabq.Length)
        Array.Clear(SC_Shape, 0, SC_Shape.Length)
        State = Nothing
        Lastime = Nothing
        Iter = 0
        Cnv_fact = 10.0F
        ' Array.Clear sets elements to zero, False or Nothing but keeps each array's length, so
        ' later code can index them without resizing.
        Array.Clear(C, 0, C.Length)
        Gc = Nothing
        Array.Clear(Gk, 0, Gk.Length)
        Gk1 = Nothing
        Array.Clear(Idy, 0, Idy.Length)
        Array.Clear(Spcz, 0, Spcz.Length)
        Array.Clear(Dha, 0, Dha.Length)
        Array.Clear(Dhb, 0, Dhb.Length)
        Array.Clear(Dh, 0, Dh.Length)
        Array.Clear(Maxgk, 0, Maxgk.Length)
        Array.Clear(Alkfct, 0, Alkfct.Length)
        Array.Clear(Gamma, 0, Gamma.Length)
        Array.Clear(SHM_Actfraction, 0, SHM_Actfraction.Length)
        Array.Clear(Namn, 0, Namn.Length)
        Iso_ncomp = Nothing
        Iso_id1 = Nothing
        Iso_id2 = Nothing
        Ipta = Nothing
        Jpta = Nothing
        Imax = Nothing
        Jmax = Nothing

        Array.Clear(Gx, 0, Gx.Length)
        Array.Clear(X, 0, X.Length)
        Array.Clear(Idx, 0, Idx.Length)
        Array.Clear(T, 0, T.Length)
        Array.Clear(a, 0, a.Length)
        Array.Clear(SC_Iads, 0, SC_Iads.Length)
        Array.Clear(SC_Iabq, 0, SC_Iabq.Length)

        DL_Diffuse = False

        Array.Clear(Idfixed, 0, Idfixed.Length)
        Array.Clear(Idepend, 0, Idepend.Length)
        Array.Clear(Idxopen, 0, Idxopen.Length)
        Array.Clear(Idydum, 0, Idydum.Length)

        Array.Clear(Iexcode, 0, Iexcode.Length)
        Array.Clear(mIconflct, 0, mIconflct.Length)
        Array.Clear(Stoica, 0, Stoica.Length)
        Array.Clear(Maxgk, 0, Maxgk.Length)
        Array.Clear(Newexcl, 0, Newexcl.Length)
        Array.Clear(Reguess, 0, Reguess.Length)

        Array.Clear(DL_M998, 0, DL_M998.Length)
        Array.Clear(DL_M999, 0, DL_M999.Length)

        ' Clearing Ierr here lets a problem read after error codes above 7 (other than 13) start
        ' cleanly.
        Ierr = 0
        Iflag = 0
        K1 = 0

        Array.Clear(SHM_Gelfraction, 0, SHM_Gelfraction.Length)
        Array.Clear(SHM_M1398, 0, SHM_M1398.Length)

        BLMoption = False

        Chargeoption = False
        Chargeoptimized = False
        SkipChargeopt = False
        ' Initialize Cationsum and Anionsum
        Cationsum = 0.0#
        Anionsum = 0.0#

        Aa = 0.0#
        Bb = 0.0#

        Netgain = 0
        Nexclude = 0
        Nxf = 0
        Action = Nothing
        Converged = Nothing

        inite()

        ' Problem and titration counters restart at zero, and the titration index and total arrays
        ' are cleared to match.
        mNprob = 0

        mNctitr = 0

        Array.Clear(mIdxtitr, 0, mIdxtitr.Length)

        Array.Clear(mStotitr, 0, mStotitr.Length)

        Array.Clear(Stoica, 0, Stoica.Length)

    End Sub

End Module
