''' <summary>
''' Solves a set of mass balances by damped Newton iteration. Each species' Gc is its Gk plus the
''' a-weighted sum of component Gx values, and C is 10^Gc. Each component row sums B*C, subtracts
''' its target in T to get a residual in the shared array my, and collects the derivatives of that
''' sum in Z. solve runs the loop, simq solves Z against my in place, and newx moves X and Gx by the
''' damped result before actvty runs. SC_adsorb1 turns plane potentials into charge totals in T
''' before residuals are formed, and SC_adsorb2 adds diffuse-layer terms to my and Z afterwards,
''' with plane indices, potentials, mCnvft, mYfacex and mOscillation carried between steps.
''' </summary>
Module modSolve
    ''' <summary>
    ''' Set in SC_adsorb1 to Rj*Tempk/SC_Fcc. Econv is ln(10) times this value, so a plane potential
    ''' -Econv*Gx equals -mLambda*ln(X), and mLambda/X is the size of dPsi/dX in every derivative
    ''' term SC_adsorb2 adds to Z.
    ''' </summary>
    Dim mLambda As Double
    ''' <summary>
    ''' Holds 0, 2 or 3. solve sets 2 after ten consecutive period-two patterns and 3 after ten
    ''' period-three patterns in the worst row's Gx (Idom 5, Iter above 10), and clears it on the
    ''' next such pass. SHM_Gelcharge reads it in between and averages gel totals when it is set.
    ''' </summary>
    Dim mOscillation As Integer
    ''' <summary>
    ''' Half the reciprocal of mLambda, so mW*Psi equals -ln(X)/2 for a plane potential; it scales
    ''' the argument of every sinh and cosh in the diffuse-layer charge and its derivative.
    ''' </summary>
    Dim mW As Double
    ''' <summary>
    ''' Global step scale read by newx. solve sets it to 1 once per call and multiplies it by 0.9 on
    ''' every restart through L0, so after three restarts each step is 0.729 of its undamped size.
    ''' </summary>
    Dim mYfacex As Double
    ''' <summary>
    ''' Per-step damping factor chosen in newx from the model options and iteration counts; inite
    ''' sets it to 0, and newx sets it to 1 on entry.
    ''' </summary>
    Dim mYfact As Double
    ''' <summary>
    ''' Set False by inite and by newx at Iter 1, and set True the first time newx halves a step
    ''' because the worst-row excess grew over two iterations.
    ''' </summary>
    Dim mYfactkoll As Boolean
    ''' <summary>
    ''' Per-species value written by DL_GainesThomasK. It is sized to the species count at the start
    ''' of solve so its index matches species i.
    ''' </summary>
    Dim mGka() As Double
    ''' <summary>
    ''' First holds each solved component's residual: the sum minus T, plus the diffuse terms from
    ''' SC_adsorb2. simq then overwrites it in place with the solution of Z*step = residual, which
    ''' newx subtracts from X.
    ''' </summary>
    Dim my() As Double
    ''' <summary>
    ''' The gel total that the previous call of SHM_Gelcharge wrote to T(SHM_M1398(iz)), indexed by
    ''' surface 6 to 11.
    ''' </summary>
    Dim mGelold(11) As Double
    ''' <summary>
    ''' The value mGelold held one call earlier. Together with mGelold it gives the three-point
    ''' average used when mOscillation is 3.
    ''' </summary>
    Dim mGelolder(11) As Double
    ''' <summary>
    ''' The last six Gx values of the worst row, with the newest at index 0. solve shifts it on each
    ''' qualifying Idom 5 iteration and compares lagged differences to detect oscillation.
    ''' </summary>
    Dim mGxwlast(5) As Double
    ''' <summary>
    ''' Per surface, SC_Ssa*SC_Solcon/SC_Fcc. Multiplying a charge density by it gives the amount
    ''' written into T, and dividing a T amount by it gives back a density. Example: a density of
    ''' 0.02 with mCnvft 0.05 gives 0.001.
    ''' </summary>
    Dim mCnvft(11) As Double
    ''' <summary>
    ''' Component index of the plane whose Gx gives mPsi0. SC_adsorb1 looks it up, and that
    ''' component's T receives the plane charge.
    ''' </summary>
    Dim mM0(11) As Integer
    ''' <summary>
    ''' Component index for the mPsib plane. It is set only for surface types 3 and 6.
    ''' </summary>
    Dim mM1(11) As Integer
    ''' <summary>
    ''' Component index for the mPsid plane. It is set for types 3, 5 and 6, and for surfaces 6 to
    ''' 11 when Idom is 5. solve also uses it to pick rows whose convergence scale is |T| alone.
    ''' </summary>
    Dim mM2(11) As Integer
    ''' <summary>
    ''' Plane potentials are rebuilt as -Econv*Gx of their plane components on every call of
    ''' SC_adsorb1, so they always follow the latest Newton step.
    ''' </summary>
    Dim mPsi0(11) As Double
    Dim mPsib(11) As Double
    Dim mPsid(11) As Double
    ''' <summary>
    ''' Pore-water potential, computed only under DL_PermanentInt with positive ionic strength.
    ''' solve compares it with mPsi0 to decide whether mSign flips.
    ''' </summary>
    Dim mPsip(11) As Double
    ''' <summary>
    ''' Holds -T(DL_M40)/DL_IntWaterRatio per surface, set during setup when DL_PermanentInt is on.
    ''' It feeds arcsinh for mPsip and the mSigfix formula.
    ''' </summary>
    Dim mRop(11) As Double
    ''' <summary>
    ''' Holds 1 for a plane, for zero ionic strength and after inite. Otherwise it is computed from
    ''' Bessel functions for a cylinder or a closed form for a sphere, and it scales every
    ''' diffuse-layer charge and residual term.
    ''' </summary>
    Dim mShapecorr(11) As Double
    ''' <summary>
    ''' Plane charge densities. Each is rebuilt from the potentials on every call of SC_adsorb1 and
    ''' turned into a T amount with mCnvft.
    ''' </summary>
    Dim mSig0(11) As Double
    Dim mSigb(11) As Double
    Dim mSigd(11) As Double
    ''' <summary>
    ''' Diffuse-layer charge density. SC_Particlecharge replaces a zero by 1e-16 and adds mSigrest
    ''' to it to seed the counterion totals.
    ''' </summary>
    Dim mSigddl(11) As Double
    ''' <summary>
    ''' Holds +1 or -1 per surface and is reset to +1 at each entry to L0. The convergence block
    ''' flips it once when mPsi0 ends below mPsip, which selects the other sign of the square root
    ''' in mSigfix.
    ''' </summary>
    Dim mSign(11) As Integer
    ''' <summary>
    ''' Fixed charge density. Under DL_PermanentSurf it comes from T of the permanent-charge
    ''' component; under DL_PermanentInt it comes from the pore formula. It is added to mSig0
    ''' whenever T of the zero plane is written.
    ''' </summary>
    Dim mSigfix(11) As Double
    ''' <summary>
    ''' The permanent-charge density left over after mSigfix under DL_PermanentInt.
    ''' SC_Particlecharge adds it to mSigddl.
    ''' </summary>
    Dim mSigrest(11) As Double
    ''' <summary>
    ''' Per-surface ratio set by Iso_CorrectlogK for Idom 6 when ionic strength is positive, and
    ''' refreshed by DL_GainesThomasK. While it is 0, DL_GainesThomasK adds no water-ratio term.
    ''' </summary>
    Dim mWaterratio(11) As Double


    ''' <summary>
    ''' Runs one problem to convergence. L0 starts or restarts an attempt; with chargecorr set, it
    ''' restores the snapshot of Gc, C, Gk, Gk1, T, X and Gx. L1 starts each iteration: compute
    ''' every species, apply the surface and charge helpers, form residuals and Z, test convergence,
    ''' then call simq, newx and actvty. Restarts are limited by notries: under 6 for a vanishing X,
    ''' under 4 for an overflowing Gc, under 8 for simq failures and runtime errors. Past those
    ''' limits it sets Ierr and calls Erreur.
    ''' </summary>
    Sub solve()
        Dim notries As Integer
        Dim citer As Integer
        Dim chargeoptimized As Boolean
        Dim systemtemp As String
        Dim nc As Integer
        Dim siteid As Integer
        Dim sc6orig As Double
        ' Ratio of each finite-sorbent site total to its sorbent's SC_Solcon at the start, indexed
        ' by site 1 to 6 and finite entry 1 to 3. SC_FiniteAdsorption multiplies the recomputed
        ' SC_Solcon by it, so each site keeps its share.
        Dim finfactor(6, 3) As Double
        ' Start values of the species and component arrays, copied once before L0. Every restart
        ' then begins from the same point rather than from the state that failed.
        Dim gcij(), ra(), gk(), rg(), rx(), gx(), rc(), tcopy() As Double
        Dim nicaflag() As Boolean

        Dim notrg As Integer
        Dim tdissolved As String
        Dim dissolvedfound As Boolean
        Dim ij As Integer
        Dim ik As Integer
        Dim counterionaccounting As String
        Dim isoqueue(100) As Integer

        Dim namchng As String
        Dim imaxa As Integer
        Dim iptaa As Integer
        Dim jmaxa As Integer
        Dim jpta As Integer
        Dim ielchrg As Integer
        Dim inocount As Integer

        Dim coln As Integer
        Dim id2 As Integer
        Dim id1 As Integer

        Dim chargecorr As Boolean
        Dim sc7orig As Double
        Dim residold As Double
        Dim resmax As Double
        Dim r As Double
        Dim myh As Double
        Dim ii As Integer
        Dim nameident As String
        Dim oscount As Integer
        Dim oscount2 As Integer
        Dim poscharge(9) As Double
        Dim negcharge(9) As Double
        Dim iary(modGlodek.Itmax + 1) As Double
        Dim rowname(modGlodek.Itmax + 1) As String

        ' Species count. All species arrays here run from 1 to nc, while solved components run
        ' from 1 to notrg.
        nc = modGlodek.Nn(1) + modGlodek.Nn(2)
        ReDim mGka(nc)
        ReDim rc(nc)
        ReDim ra(nc)
        ReDim gk(nc)
        ReDim rg(nc)
        ReDim nicaflag(nc)
        ' Z gets one row and column per entry up to Nnn, which is wider than the notrg rows that
        ' simq uses.
        ReDim modGlodek.Z(modGlodek.Nnn, modGlodek.Nnn)

        ' For Idom 6, species whose Idy lies in 13410000..13649999 are flagged, and Iso_adsconc is
        ' sized to the species count.
        If modGlodek.Idom = 6 Then
            ReDim modGlodek.Iso_adsconc(nc)
            For i As Integer = 1 To nc
                If modGlodek.Idy(i) >= 13410000 And modGlodek.Idy(i) <= 13649999 Then
                    nicaflag(i) = True
                End If
            Next
        End If

        If modGlodek.SC_AdsorptionFiniteOption = True Then
            For i As Integer = 1 To 3
                If modGlodek.SC_AdsorptionFiniteNo(i) >= 1 Then
                    siteid = modGlodek.SC_AdsorptionFiniteNo(i)
                    For ijk As Integer = 1 To 6
                        ' Site ids follow 1610 + site + 20*(sorbent - 1); site 2 of sorbent 3
                        ' gives 1652. A site with no component index gets factor 0, and
                        ' SC_FiniteAdsorption then skips it.
                        siteid = 1610 + ijk + ((modGlodek.SC_AdsorptionFiniteNo(i) - 1) * 20)
                        Call iadxx(siteid)
                        If Iadx > 0 Then
                            ' Example: T(Iadx) = 0.002 with SC_Solcon = 4 gives a factor of
                            ' 0.0005.
                            finfactor(ijk, i) = modGlodek.T(Iadx) / modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(i))
                        Else
                            finfactor(ijk, i) = 0
                        End If
                    Next
                End If
            Next
        End If


        ' Solved components exclude the Nn(3) and Nn(4) blocks. With none left there is nothing to
        ' iterate, so Ierr 12 is raised.
        notrg = modGlodek.Nnn - modGlodek.Nn(3) - modGlodek.Nn(4)
        If notrg < 1 Then
            modGlodek.Ierr = 12
            Erreur()
            Exit Sub
        End If
        ReDim rx(notrg), gx(notrg), tcopy(notrg)

        ' This loop runs once, before L0. For sorbent species in 16010000..16999999, Gk_Orig2 is
        ' added to Gk before the snapshot is taken, so restarts restore the adjusted value and
        ' never add it a second time.
        For i As Integer = 1 To nc
            If modGlodek.Idy(i) > 16010000 And modGlodek.Idy(i) < 16999999 Then
                If modGlodek.SC_AdsorptionFiniteOption = True Then
                    modGlodek.Gk(i) = modGlodek.Gk(i) + modGlodek.Gk_Orig2(i)
                    modGlodek.Gk1(i) = modGlodek.Gk(i)
                End If
            End If

            ra(i) = modGlodek.Gc(i)
            gk(i) = modGlodek.Gk(i)
            rg(i) = modGlodek.Gk1(i)
            rc(i) = modGlodek.C(i)
        Next

        For i As Integer = 1 To notrg
            citer = modGlodek.Idx(i)
            gx(i) = modGlodek.Gx(i)
            rx(i) = modGlodek.X(i)
            tcopy(i) = modGlodek.T(i)
        Next

        mYfacex = 1

' Entry to each attempt. A restart arrives here with chargecorr True from any of these: the X
' check, the Gc overflow checks, chargeoptimize, the early Idom 5 convergence case, a simq
' failure, or the L4 handler.
L0:

        ' Restoring every copy before ChargeBalance makes a retry start from the initial guesses.
        ' Iter, ij and ik go back to 0, so the thresholds that gate finite adsorption, Idom 6
        ' charge optimisation and SHM_wssr9 start over.
        If chargecorr = True Then
            For i As Integer = 1 To nc
                modGlodek.Gc(i) = ra(i)
                modGlodek.C(i) = rc(i)
                modGlodek.Gk(i) = gk(i)
                modGlodek.Gk1(i) = rg(i)
            Next
            For i As Integer = 1 To notrg
                modGlodek.T(i) = tcopy(i)
                modGlodek.X(i) = rx(i)
                modGlodek.Gx(i) = gx(i)
            Next
            ' From here on any runtime error jumps to L4, which restarts while notries < 8 and
            ' Idom > 1. Otherwise solve stops with Ierr 9.
            On Error GoTo L4
            ChargeBalance()
            mYfacex = mYfacex * 0.9
            modGlodek.Iter = 0
            ij = 0
            ik = 0
            notries += 1
        End If

        ' ielchrg is zeroed only when an attempt begins with Iter 0, and it counts entries through
        ' L0. alkcor runs only while it is 1.
        If modGlodek.Iter = 0 Then ielchrg = 0
        ' chargeoptimized starts False on each attempt, so chargeoptimize is skipped on the first
        ' iteration. It can run only after ChargeBalance has been called at the end of an
        ' iteration.
        chargeoptimized = False
        ' systemtemp is passed to chargeoptimize as its pass flag. Resetting it to n makes the
        ' first call of each attempt take a fixed step, because the secant needs a previous charge
        ' difference.
        systemtemp = "n"

        For j As Integer = 1 To 7
            mSign(j) = 1
        Next
        tdissolved = "n"
        ' counterionaccounting goes to SC_adsorb1 as adspass. n makes it redo its index setup on
        ' its first call in each attempt.
        counterionaccounting = "n"
        namchng = "n"
        ' The site amounts of surfaces 6 and 7 are captured at each entry to L0 as the references
        ' SHM_wssr9 scales against.
        If modGlodek.SHM_FAcalc Then
            sc6orig = modGlodek.SC_Solcon(6)
            sc7orig = modGlodek.SC_Solcon(7)
        End If

        ' Only on a fresh problem (Iter 0, not a restart) is the previous problem's sweep row
        ' written to file 25, after which Sweepvalue and Ermsg are reset. The write needs Beenhere
        ' already set, and this block sets it. namchng was just set to n, so that part of the test
        ' always holds.
        If modGlodek.Iter = 0 And namchng = "n" And chargecorr = False Then
            If modGlodek.Beenhere = True Then
                For i As Integer = 1 To modGlodek.Countess
                    Write(25, modGlodek.Sweepvalue(i))
                Next
                Write(25, modGlodek.Ermsg)
                Print(25, vbCrLf)
                For i As Integer = 1 To modGlodek.Countess
                    modGlodek.Sweepvalue(i) = 0
                    modGlodek.Ermsg = "no"
                Next
            End If
            modGlodek.Beenhere = True
        End If

        ielchrg += 1

' Start of each iteration. A component X at or below 1e-310 in size gives no finite log, so the
' attempt restarts (Idom above 1, under 6 tries) or stops with Ierr 10. dissolvedfound records any
' row marked t, which holds convergence off until Iter 7.
L1:
        For k As Integer = 1 To notrg
            If modGlodek.Tdissolved(k) = "t" Then
                dissolvedfound = True
            End If
            If Math.Abs(modGlodek.X(k)) <= 10 ^ -310 Then
                If modGlodek.Idom > 1 And notries < 6 Then
                    modGlodek.Converged = "n"
                    chargecorr = True
                    GoTo L0
                Else
                    modGlodek.Ierr = 10
                    Erreur()
                    Exit Sub
                End If
            End If
        Next

        ' Z is built with += below, so it must be cleared on every iteration.
        Array.Clear(modGlodek.Z, 0, modGlodek.Z.Length)
        id1 = 1440000
        id2 = 1499999


        ' Finite-sorbent capacities are recomputed only from Iter 11 on. The convergence test also
        ' refuses to accept convergence before Iter 12 while this option is on.
        If modGlodek.SC_AdsorptionFiniteOption = True And modGlodek.Iter > 10 Then Call SC_FiniteAdsorption(ij, finfactor, gk)


        ' chargeoptimize adjusts the Gk of the Idy 330 species and shifts every other Gk in
        ' proportion; if it flags tryagain, the attempt restarts. For Idom other than 6 this
        ' happens on every iteration after the first.
        If chargeoptimized = True Then
            If modGlodek.Idom <> 6 Then
                chargecorr = False
                chargeoptimize(systemtemp, ij, nc, notries, chargecorr)
                If chargecorr And modGlodek.Idom > 1 Then GoTo L0
            End If
        End If

        If chargeoptimized = True And modGlodek.Idom = 6 Then
            ' And binds before Or, so the call happens when ij is 10 or more with Iter under 300,
            ' or when ij is 40 or more. chargeoptimize sets ij back to 0, so at least ten
            ' iterations pass between calls. Example: ij 12 at Iter 350 does not qualify; ij 40
            ' does.
            If ij >= 10 And modGlodek.Iter < 300 Or ij >= 40 Then
                chargecorr = False
                chargeoptimize(systemtemp, ij, nc, notries, chargecorr)
                If chargecorr And modGlodek.Idom > 1 Then GoTo L0
            End If
        End If

        ' Species loop. Each species' r starts from a corrected Gk and gains a(i,k)*Gx(k) for its
        ' components; Gc and C follow. inocount counts the species deferred under Idom 6.
        inocount = 0
        For i As Integer = 1 To nc
            If chargeoptimized = True Then
                ' Once charge optimisation has run, chargeoptimize has already set Gc and C of the
                ' Idy 330 species, so its mass-action update is skipped.
                If modGlodek.Idy(i) = 330 Then
                    GoTo L3
                End If
            End If

            ' And binds before Or, so this tests six open ranges. coln picks the gel surface:
            ' 17995000 gives Int(6005000/1000000) = 6, and 22990001 gives 11. Gk is then lowered
            ' by (Spcz - 1) times the log of how far the gel total exceeds C of the species with
            ' id (coln+11)*100 + 99 (1799 for coln 6). Nothing changes unless that excess is
            ' positive.
            If modGlodek.Idy(i) > 17990000 And modGlodek.Idy(i) < 17999999 Or modGlodek.Idy(i) > 18990000 And modGlodek.Idy(i) < 18999999 _
        Or modGlodek.Idy(i) > 19990000 And modGlodek.Idy(i) < 19999999 Or modGlodek.Idy(i) > 20990000 And modGlodek.Idy(i) < 20999999 _
        Or modGlodek.Idy(i) > 21990000 And modGlodek.Idy(i) < 21999999 Or modGlodek.Idy(i) > 22990000 And modGlodek.Idy(i) < 22999999 Then
                coln = Int((modGlodek.Idy(i) - 11990000) / 1000000)
                If modGlodek.SHM_M1398(coln) <> 0 Then
                    imaxa = (coln + 11) * 100 + 99
                    Call iadyy(imaxa)
                    If modGlodek.T(modGlodek.SHM_M1398(coln)) > modGlodek.C(Iady) Then
                        modGlodek.Gk(i) = modGlodek.Gk(i) - (modGlodek.Spcz(i) - 1) * Log10(modGlodek.T(modGlodek.SHM_M1398(coln)) - modGlodek.C(Iady))
                    End If
                End If
            End If

            ' Names ending in D or D(s) with Idy above 1040 take their value from
            ' DL_GainesThomasK, using the charge sums from the last SC_adsorb1 call. Isotherm
            ' species (Idy 13010000..13649999) under the listed models go to Iso_CorrectlogK.
            ' Under Idom 6 they are queued instead, until every other species has its C for this
            ' iteration.
            If (Right(modGlodek.Namn(i), 1) = "D" Or Right(modGlodek.Namn(i), 4) = "D(s)") And modGlodek.Idy(i) > 1040 Then
                Call DL_GainesThomasK(i, r, negcharge, poscharge)
            ElseIf modGlodek.Idy(i) > 13010000 And modGlodek.Idy(i) < 13649999 And (modGlodek.Isomodeltype = "Langmuir-Freundlich" Or modGlodek.Isomodeltype = "NICA" Or modGlodek.Isomodeltype = "Temkin" Or modGlodek.Idom = 6 Or modGlodek.Isooption = "Total dissolved") Then
                If modGlodek.Idom = 6 Then
                    inocount += 1
                    isoqueue(inocount) = i
                    GoTo L3
                End If
                ' Iso_CorrectlogK returns the corrected term through r and may rewrite Gk(i). gk
                ' is the untouched snapshot it corrects from.
                Call Iso_CorrectlogK(i, nc, r, gk)
            ElseIf modGlodek.Idy(i) > 13010000 And modGlodek.Idy(i) < 13649999 And modGlodek.Isooption = "Activity" Then

                ' Under the Activity option, Gk is rebuilt from the snapshot plus log10 of the
                ' unit factor of the matching isotherm element. jmaxa keeps the last match.
                For iptaa = 1 To modGlodek.Iso_elcount
                    If modGlodek.Iso_id1(i) = modGlodek.Iso_elid(iptaa) Then jmaxa = iptaa
                Next
                modGlodek.Gk(i) = gk(i) + Math.Log10(modGlodek.Iso_unitconv(jmaxa))
                r = modGlodek.Gk(i)
            Else
                r = modGlodek.Gk(i)
            End If
            ' Adds a(i,k)*Gx(k) over only the Jmax(i) components listed in Jpta, so the sum stays
            ' sparse.
            For jpta = 1 To modGlodek.Jmax(i)
                r += modGlodek.a(i, modGlodek.Jpta(i, jpta)) * modGlodek.Gx(modGlodek.Jpta(i, jpta))
            Next
            ' Values below -300 are held at -300, so C stays a normal double. Above 300 the
            ' attempt restarts (Idom above 1, under 4 tries) or stops with Ierr 9. Example: r =
            ' -320 gives Gc -300 and C 1e-300.
            If r < -300.0# Then
                modGlodek.Gc(i) = -300.0#
            Else
                modGlodek.Gc(i) = r
            End If
            If modGlodek.Gc(i) > 300.0# Then
                modGlodek.Converged = "n"
                If notries < 4 And modGlodek.Idom > 1 Then
                    chargecorr = True
                    GoTo L0
                Else
                    modGlodek.Ierr = 9
                    Erreur()
                    Exit Sub
                End If
            End If
            ' C is 10 to the power Gc, so Gc and Gk act as base-10 logs throughout.
            modGlodek.C(i) = 10 ^ modGlodek.Gc(i)

L3:
            ' After the last species, the queued Idom 6 isotherm species go through the same sum,
            ' clamp and overflow rules. Deferring them lets Iso_CorrectlogK read this iteration's
            ' C of all other species.
            If i = nc And modGlodek.Idom = 6 Then
                For ijk As Integer = 1 To inocount
                    Call Iso_CorrectlogK(isoqueue(ijk), nc, r, gk)
                    For jpta = 1 To modGlodek.Jmax(isoqueue(ijk))
                        r += modGlodek.a(isoqueue(ijk), modGlodek.Jpta(isoqueue(ijk), jpta)) * modGlodek.Gx(modGlodek.Jpta(isoqueue(ijk), jpta))
                    Next
                    If r < -300.0# Then
                        modGlodek.Gc(isoqueue(ijk)) = -300.0#
                    Else
                        modGlodek.Gc(isoqueue(ijk)) = r
                    End If
                    If modGlodek.Gc(isoqueue(ijk)) > 300.0# Then
                        modGlodek.Converged = "n"
                        If notries < 4 And modGlodek.Idom > 1 Then
                            chargecorr = True
                            GoTo L0
                        Else
                            modGlodek.Ierr = 9
                            Erreur()
                            Exit Sub
                        End If
                    End If
                    modGlodek.C(isoqueue(ijk)) = 10 ^ modGlodek.Gc(isoqueue(ijk))
                Next
            End If

        Next

        ' Idom is an Integer, so this covers 1..4. Species in the id1..id2 id range take Gc and
        ' C from GAU_composit instead of mass action.
        If modGlodek.Idom > 0 And modGlodek.Idom < 4.5 Then
            For j As Integer = 1 To nc
                If modGlodek.Idy(j) >= id1 And modGlodek.Idy(j) <= id2 Then
                    Call modGaussDOM.GAU_composit(j, modGlodek.GAU_Gclig)
                    modGlodek.Gc(j) = modGlodek.GAU_Gclig
                    modGlodek.C(j) = 10 ^ modGlodek.GAU_Gclig

                End If
            Next
        End If

        ' The alkalinity correction rewrites T of the component with id 140 from the species
        ' concentrations just computed. That is why it sits after the species loop and before the
        ' residuals.
        If modGlodek.Icoralk <> 0 And ielchrg = 1 Then
            alkcor()
        End If

        ' Surface charge work is needed when any surface type exceeds 1. SC_adsorb1 sets
        ' counterionaccounting to y after its first call unless finite adsorption is on, which
        ' lets later iterations skip its setup.
        If modGlodek.SC_Iads.Max() > 1 Then Call SC_adsorb1(counterionaccounting, nc, negcharge, poscharge)

        ' ReDim gives zeroed arrays on every iteration. my has to exist here even after
        ' chargeoptimize has set it to Nothing.
        ReDim my(notrg), gcij(notrg)

        ' Residual and derivative pass. Each species in a row's list adds B*C to r, and for each
        ' of its components k adds a(k)*B*C/X(k) to Z(i,k). Because C is proportional to the
        ' product of X(k)^a(k), this is exactly d(B*C)/dX(k): C = K*X1^2*X2 adds 2*C/X1 to Z(i,1)
        ' and C/X2 to Z(i,2). Rows marked y or t use the Imaxdiss and Jptadiss lists instead.
        For i As Integer = 1 To notrg
            r = 0
            If modGlodek.Tdissolved(i) = "y" Or modGlodek.Tdissolved(i) = "t" Then
                For k As Integer = 1 To modGlodek.Imaxdiss(i)
                    imaxa = modGlodek.Iptadiss(i, k)
                    residold = modGlodek.C(imaxa) * modGlodek.B(imaxa, i)
                    For jpta = 1 To modGlodek.Jmaxdiss(imaxa)
                        modGlodek.Z(i, modGlodek.Jptadiss(imaxa, jpta)) = modGlodek.Z(i, modGlodek.Jptadiss(imaxa, jpta)) + modGlodek.a(imaxa, modGlodek.Jptadiss(imaxa, jpta)) * residold / modGlodek.X(modGlodek.Jptadiss(imaxa, jpta))
                    Next
                    r += residold
                Next
            Else
                For k As Integer = 1 To modGlodek.Imax(i)
                    imaxa = modGlodek.Ipta(i, k)
                    residold = modGlodek.C(imaxa) * modGlodek.B(imaxa, i)
                    namchng = modGlodek.Namn(imaxa)

                    For jpta = 1 To modGlodek.Jmax(imaxa)
                        modGlodek.Z(i, modGlodek.Jpta(imaxa, jpta)) = modGlodek.Z(i, modGlodek.Jpta(imaxa, jpta)) + modGlodek.a(imaxa, modGlodek.Jpta(imaxa, jpta)) * residold / modGlodek.X(modGlodek.Jpta(imaxa, jpta))
                    Next
                    r += residold
                Next
            End If
            ' Residual: the computed sum minus the target in T. Z(i,·) holds its derivatives, so
            ' solving Z*step = my gives the Newton step.
            my(i) = r - modGlodek.T(i)
        Next

        ' SC_adsorb2 adds the diffuse-layer charge to residuals and the capacitor and diffuse
        ' derivatives to Z. It must follow the pass above that fills both.
        If modGlodek.SC_Numads > 0.5 Or modGlodek.Idom = 5 Then Call SC_adsorb2()

        ' Convergence is assumed here; each test below can only set it back to n.
        modGlodek.Converged = "y"
        ' Once ChargeBalance has been called here, chargeoptimized makes the next iteration call
        ' chargeoptimize.
        If modGlodek.Chargeoption = True And modGlodek.SkipChargeopt = False Then
            chargeoptimized = True
            ChargeBalance()
        End If

        ' Bound for Diff while charge optimisation is active. SHM_FAcalc loosens it from 1e-5 to
        ' 2e-4.
        Dim difftolerance As Single = 0.00001

        If modGlodek.SHM_FAcalc Then
            difftolerance = 0.0002
        End If
        ' From the 11th iteration of an attempt, SHM_wssr9 redistributes the sites between
        ' surfaces 6 and 7, using the T values copied at the start as references.
        If ij > 10 And modGlodek.SHM_FAcalc Then
            Call SHM_wssr9(nc, sc6orig, sc7orig, tcopy)
        End If


        ' Convergence scale per row: the larger of |T(i)| and the largest |B*C| among its species.
        ' A row that is the mPsid component of a type 3, 5 or 6 surface uses |T(i)| alone, floored
        ' at 1e-10. Example: T 1e-3, largest term 5e-3 and my 2e-8 give a relative residual of
        ' 4e-6, which is compared with Eps.
        For i As Integer = 1 To notrg
            residold = Math.Abs(modGlodek.T(i))
            For j As Integer = 1 To 7
                If modGlodek.SC_Solcon(j) > 10 ^ -310 And i = mM2(j) Then
                    If modGlodek.SC_Iads(j) = 3 Or modGlodek.SC_Iads(j) = 6 Or modGlodek.SC_Iads(j) = 5 Then
                        If residold < 10 ^ -10 Then residold = 10 ^ -10
                        GoTo L10
                    End If
                End If
            Next
            For jpta = 1 To modGlodek.Imax(i)
                ii = modGlodek.Ipta(i, jpta)
                myh = Math.Abs(modGlodek.B(ii, i) * modGlodek.C(ii))
                If myh >= residold Then
                    residold = myh
                End If
            Next
L10:
            ' A row whose scale is not above 1e-310 keeps gcij at 0 and leaves Converged alone.
            ' Otherwise minimum iteration counts apply: Iter 7 for Idom 6 or dissolved rows, Iter
            ' 12 with finite adsorption, and Iter 3 always.
            If residold > 10 ^ -310 Then
                gcij(i) = Math.Abs(my(i)) / residold
                If modGlodek.Idom = 6 And modGlodek.Iter <= 6 Then modGlodek.Converged = "n"
                If dissolvedfound And modGlodek.Iter <= 6 Then modGlodek.Converged = "n"
                If modGlodek.SC_AdsorptionFiniteOption And modGlodek.Iter <= 11 Then modGlodek.Converged = "n" ' the finite rescale starts at Iter 11
                If modGlodek.Chargeoption = False Or modGlodek.SkipChargeopt = True Then
                    If gcij(i) > modGlodek.Eps Or modGlodek.Iter <= 2 Then modGlodek.Converged = "n"
                Else
                    ' With charge optimisation on, convergence depends on Diff instead of the row
                    ' residual. A large row residual while Diff is still too big also clears
                    ' chargeoptimized, so chargeoptimize is skipped on the next iteration.
                    If modGlodek.Diff > difftolerance Then
                        modGlodek.Converged = "n"
                        If gcij(i) > modGlodek.Eps Then chargeoptimized = False
                    ElseIf modGlodek.Iter <= 2 Then
                        modGlodek.Converged = "n"
                    Else
                        modGlodek.Chargeoptimized = True
                    End If
                End If
                ' gcij becomes the absolute tolerance Eps*scale, which is used below to find an
                ' unresolved row.
                gcij(i) = modGlodek.Eps * residold
            End If
        Next


        If modGlodek.Converged = "y" Then
            ' Idom 5 never accepts convergence before Iter 7 while under 8 tries. It restarts
            ' instead, which also shrinks mYfacex.
            If modGlodek.Idom = 5 And modGlodek.Iter < 7 And notries < 8 Then
                chargecorr = True
                GoTo L0
            End If

            If tdissolved = "y" Then
                modGlodek.Isopt = 0
                tdissolved = "n"
                ik = 0
            ElseIf modGlodek.DL_PermanentInt Then
                ' Under DL_PermanentInt, a surface whose mPsi0 ends below mPsip has its mSign
                ' flipped, once per attempt. One more iteration is then forced with the other sign
                ' of mSigfix.
                For i As Integer = 1 To 7
                    If mPsi0(i) < mPsip(i) And mSign(i) = 1 Then
                        mSign(i) = -1
                        modGlodek.Converged = "n"
                    End If
                Next
            End If

            If tdissolved <> "y" And modGlodek.Converged <> "n" Then
                Exit Sub    'Exit subroutine solve since charge is optimized
            End If
        End If

        ' Both counters rise together. chargeoptimize can set ij back to 0, while Iter drives
        ' Itmax and the helper thresholds.
        modGlodek.Iter += 1
        ij += 1


        ' c2 ends at the highest-numbered row whose |my| exceeds its tolerance, which is not
        ' necessarily the largest. Its excess is stored in iary at this Iter, and newx compares it
        ' with the value from two iterations earlier.
        Dim c2 As Integer = 0
        For i As Integer = 1 To notrg
            If Math.Abs(my(i)) - gcij(i) > 0 Then
                c2 = i
                resmax = Math.Abs(my(i)) - gcij(i)
                iary(modGlodek.Iter) = resmax
            End If
        Next
        If c2 > 0 Then
            ' rowname records the name of the species with that row's id. From Iter 11 on,
            ' nameident is y when that name differs from the previous iteration's. nameident
            ' resets the oscillation counters and is passed to newx.
            iadyy(modGlodek.Idx(c2))
            ii = Iady
            rowname(modGlodek.Iter) = modGlodek.Namn(ii)
            If modGlodek.Iter > 10 Then
                If rowname(modGlodek.Iter) <> rowname(modGlodek.Iter - 1) Then
                    nameident = "y"
                Else
                    nameident = "n"
                End If
            End If
            ' Oscillation check for Idom 5: the worst row's Gx is pushed into mGxwlast. The first
            ' test counts a period-two pattern, where values two apart are nearly equal while
            ' neighbours differ 100 times more; for history 1, 5, 1, 5, 1, En is 0 and Tre is 4,
            ' so oscount grows. The second test counts period three the same way. Ten consecutive
            ' hits set mOscillation.
            If modGlodek.Idom = 5 And modGlodek.Iter > 10 Then
                mOscillation = 0
                For jk As Integer = 5 To 1 Step -1
                    mGxwlast(jk) = mGxwlast(jk - 1)
                Next jk
                mGxwlast(0) = modGlodek.Gx(c2)
                If (ij = 0) Or (nameident = "y") Then
                    oscount = 0
                    oscount2 = 0
                End If
                Dim En As Double = Math.Abs(mGxwlast(0) - mGxwlast(2))
                Dim [To] As Double = Math.Abs(mGxwlast(1) - mGxwlast(3))
                Dim Tre As Double = Math.Abs(mGxwlast(1) - mGxwlast(2))
                Dim Fire As Double = Math.Abs(mGxwlast(3) - mGxwlast(4))
                If En < 0.01 * Tre And [To] < 0.01 * Fire Then
                    oscount += 1
                Else
                    oscount = 0
                End If
                En = Math.Abs(mGxwlast(0) - mGxwlast(3))
                [To] = Math.Abs(mGxwlast(1) - mGxwlast(4))
                Tre = Math.Abs(mGxwlast(2) - mGxwlast(5))
                Fire = Math.Abs(mGxwlast(1) - mGxwlast(2))
                Dim femten As Double = Math.Abs(mGxwlast(1) - mGxwlast(3))
                Dim sexten As Double = Math.Abs(mGxwlast(2) - mGxwlast(3))
                Dim sjutton As Double = Math.Abs(mGxwlast(2) - mGxwlast(4))
                Dim atten As Double = Math.Abs(mGxwlast(3) - mGxwlast(4))
                Dim nitten As Double = Math.Abs(mGxwlast(3) - mGxwlast(5))
                Dim tjugo As Double = Math.Abs(mGxwlast(4) - mGxwlast(5))
                If En < 0.01 * Fire And En < 0.01 * femten And En < 0.01 * sexten And [To] < 0.01 * femten And [To] < 0.01 * sexten And [To] < 0.01 * sjutton And Tre < 0.01 * sjutton And Tre < 0.01 * atten And Tre < 0.01 * nitten And Tre < 0.01 * tjugo Then
                    oscount2 += 1
                Else
                    oscount2 = 0
                End If
                If oscount = 10 Then
                    oscount = 0
                    mOscillation = 2
                End If
                If oscount2 = 10 Then
                    oscount2 = 0
                    mOscillation = 3
                End If
            End If
        End If


        ' Itmax caps iterations per attempt. iary and rowname are sized Itmax + 1, so this check
        ' also keeps their indices in range.
        If modGlodek.Iter > modGlodek.Itmax Then
            modGlodek.Ierr = 13
            Erreur()
            Exit Sub
        End If
        ' simq sets Ierr 9 for a singular Z. While restarts remain, it returns without reporting,
        ' and the attempt restarts here with Ierr cleared.
        Call simq(notries)
        If modGlodek.Ierr <> 0 And notries < 8 And modGlodek.Idom > 1 Then
            modGlodek.Ierr = 0
            modGlodek.Converged = "n"
            chargecorr = True
            GoTo L0
        ElseIf modGlodek.Ierr <> 0 Then
            Erreur()
            Exit Sub
        End If


        ' newx applies the damped step from my to X and Gx, then actvty runs before the next
        ' iteration; ik counts these steps.
        newx(ij, nameident, iary)

        actvty()

        ik += 1

        GoTo L1

' Runtime errors after On Error GoTo L4 land here. With tries left, the attempt restarts under the
' same limit of 8 as a simq failure; otherwise Ierr 9 is reported.
L4:
        If notries < 8 And modGlodek.Idom > 1 Then
            chargecorr = True
            GoTo L0
        End If
        modGlodek.Ierr = 9
        Erreur()
    End Sub

    ''' <summary>
    ''' Solves Z*x = my over the first kk = notrg rows and columns by Gaussian elimination with
    ''' partial pivoting. The solution is left in my and Z is overwritten. Example: rows (1, 2) and
    ''' (3, 4) with my (5, 6) pivot on row 2; elimination gives my(2) = 4.5, and back substitution
    ''' gives my(1) = -4.
    ''' </summary>
    Sub simq(ByRef notries As Integer)
        Dim i, j, k, l, m, n As Integer
        Dim kk As Integer
        Dim mat As Integer
        Dim r As Double
        kk = modGlodek.Nnn - modGlodek.Nn(3) - modGlodek.Nn(4)
        ' A single component needs no elimination; its step is the residual divided by its one
        ' derivative.
        If kk = 1 Then
            my(1) = my(1) / modGlodek.Z(1, 1)
            Exit Sub
        End If
        mat = kk - 1
        For i = 1 To mat
            r = 0
            j = 0
            ' Pivot choice: the row from i down with the largest |Z(l,i)|. j stays 0 only if that
            ' part of the column is all zero, in which case Z is singular.
            For l = i To kk
                If Math.Abs(modGlodek.Z(l, i)) > r Then
                    j = l
                    r = Math.Abs(modGlodek.Z(l, i))
                End If
            Next l
            ' While the caller may still restart (notries under 8, Idom above 1), only Ierr is set
            ' and solve handles it; otherwise Erreur is called here as well.
            If j = 0 And notries < 8 And modGlodek.Idom > 1 Then
                modGlodek.Ierr = 9
                Exit Sub
            ElseIf j = 0 Then
                modGlodek.Ierr = 9
                Erreur()
                Exit Sub
            End If
            ' The row swap covers columns i to kk only; entries left of column i are no longer
            ' read.
            If j = i Then GoTo 30
            r = my(i)
            my(i) = my(j)
            my(j) = r
            For l = i To kk
                r = modGlodek.Z(i, l)
                modGlodek.Z(i, l) = modGlodek.Z(j, l)
                modGlodek.Z(j, l) = r
            Next l
30:         n = i + 1
            ' Eliminates below the pivot. A zero entry already needs nothing, so it is skipped.
            For j = n To kk
                If modGlodek.Z(j, i) = 0 Then GoTo 20
                r = modGlodek.Z(j, i) / modGlodek.Z(i, i)
                my(j) = my(j) - r * my(i)
                For l = i To kk
                    modGlodek.Z(j, l) -= r * modGlodek.Z(i, l)
                Next l
20:         Next j

        Next i

        ' Back substitution runs from the last row up, using the upper triangle left in Z.
        my(kk) = my(kk) / modGlodek.Z(kk, kk)
        mat = kk - 1
        For m = 1 To mat
            j = kk - m
            k = j + 1
            For i = k To kk
                my(j) -= my(i) * modGlodek.Z(j, i)
            Next i


            my(j) = my(j) / modGlodek.Z(j, j)
        Next m
    End Sub

    ''' <summary>
    ''' Turns plane potentials into charge totals. On a first call (adspass n) it computes Econv,
    ''' mLambda and mW and looks up component indices for each active surface. Later calls jump to
    ''' L5, unless finite adsorption is on, since SC_Solcon (and so mCnvft) can then change. From L5
    ''' it recomputes potentials, densities and plane T values, then counterion totals through
    ''' SC_Particlecharge, then the Idom 6 diffuse totals and Idom 5 gel charges.
    ''' </summary>
    Sub SC_adsorb1(ByRef adspass As String, ByRef nc As Integer, ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
        Dim ij As Integer
        Dim elsplu As Integer
        Dim iq As Integer
        Dim sum As Double
        Dim siteindex(6) As Integer

        ' At the start of a problem, the counterion and permanent-charge index tables are cleared,
        ' so surfaces not set up this time keep index 0.
        If modGlodek.Iter = 0 Then
            Array.Clear(modGlodek.DL_M40, 0, modGlodek.DL_M40.Length)
            Array.Clear(modGlodek.DL_M998, 0, modGlodek.DL_M998.Length)
            Array.Clear(modGlodek.DL_M999, 0, modGlodek.DL_M999.Length)
        End If


        If adspass = "y" Then GoTo L5
        ' psi = -Econv*Gx = -mLambda*ln(X), so mW*psi equals -ln(X)/2. Example: Gx = -1 gives
        ' mW*psi = 1.1513.
        modGlodek.Econv = Math.Log(10) * modGlodek.Rj * modGlodek.Tempk / modGlodek.SC_Fcc
        mLambda = modGlodek.Rj * modGlodek.Tempk / modGlodek.SC_Fcc
        mW = 1 / (2 * mLambda)
        ' Setup is marked done only when finite adsorption is off. The flag lives in solve and
        ' goes back to n at each attempt.
        If adspass = "n" And modGlodek.SC_AdsorptionFiniteOption = False Then adspass = "y"

        For i As Integer = 1 To 5
            ' Ids come in per-surface blocks: steps of 20 from 1601 and steps of 2 from 998 and
            ' 999. Surface 3 gets 1641 for its zero plane and 1002 and 1003 for its counterion
            ' slots. Type 99 surfaces are set up even when SC_Solcon is zero.
            If modGlodek.SC_Solcon(i) > 10 ^ -310 Or modGlodek.SC_Iads(i) = 99 Then
                mCnvft(i) = modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i) / modGlodek.SC_Fcc
                If modGlodek.DL_PermanentSurf = True Or modGlodek.DL_PermanentInt = True Then

                    If modGlodek.DL_PermanentSurf = True Then
                        ij = 1607 + ((i - 1) * 20)
                        iadxx(ij)
                        modGlodek.DL_M40(i) = Iadx
                    ElseIf modGlodek.DL_PermanentInt = True Then
                        ij = 1608 + ((i - 1) * 20)
                        iadxx(ij)
                        modGlodek.DL_M40(i) = Iadx
                    End If


                    ' mSigfix turns the permanent-charge amount into a density,
                    ' T*SC_Fcc/(Solcon*Ssa), the inverse of mCnvft. A surface with no such
                    ' component gets 0. For type 99 the amount is copied into the counterion slot
                    ' and the negative sum instead.
                    If modGlodek.DL_M40(i) = 0 Then
                        mSigfix(i) = 0
                    ElseIf modGlodek.SC_Iads(i) <> 99 And modGlodek.DL_PermanentSurf = True Then
                        mSigfix(i) = modGlodek.T(modGlodek.DL_M40(i)) * modGlodek.SC_Fcc / (modGlodek.SC_Solcon(i) * modGlodek.SC_Ssa(i))
                    ElseIf modGlodek.SC_Iads(i) <> 99 And modGlodek.DL_PermanentInt = True Then
                        mRop(i) = -modGlodek.T(modGlodek.DL_M40(i)) / modGlodek.DL_IntWaterRatio(i)
                    ElseIf modGlodek.SC_Iads(i) = 99 Then
                        ij = 998 + ((i - 1) * 2)
                        iadxx(ij)
                        modGlodek.DL_M998(i) = Iadx
                        modGlodek.T(modGlodek.DL_M998(i)) = modGlodek.T(modGlodek.DL_M40(i))
                        sumnegcharge(i) = modGlodek.T(modGlodek.DL_M40(i))
                    End If

                End If

                ' mM0 is needed for every active surface. Counterion slots are looked up only when
                ' the diffuse layer is on, the surface is not type 99, and a counterion value is
                ' set.
                ij = 1601 + ((i - 1) * 20)
                iadxx(ij)
                mM0(i) = Iadx
                If modGlodek.DL_Diffuse = True And modGlodek.SC_Iads(i) <> 99 Then
                    If modGlodek.DL_Counterionvalue(i) <> 0 Then
                        ij = 998 + ((i - 1) * 2)
                        iadxx(ij)
                        modGlodek.DL_M998(i) = Iadx
                    End If
                    If modGlodek.DL_Counterionvalue(i) <> 0 Then
                        ij = 999 + ((i - 1) * 2)
                        iadxx(ij)
                        modGlodek.DL_M999(i) = Iadx
                    End If
                End If

                ' Types 3 and 6 use three planes (mM0, mM1, mM2) and type 5 uses two (mM0, mM2).
                ' Their ids are 1602 and 1603 plus 20 per surface.
                If modGlodek.SC_Iads(i) = 3 Or modGlodek.SC_Iads(i) = 6 Then
                    ij = 1602 + ((i - 1) * 20)
                    iadxx(ij)
                    mM1(i) = Iadx
                    ij = 1603 + ((i - 1) * 20)
                    iadxx(ij)
                    mM2(i) = Iadx
                ElseIf modGlodek.SC_Iads(i) = 5 Then
                    ij = 1603 + ((i - 1) * 20)
                    iadxx(ij)
                    mM2(i) = Iadx
                End If

                ' For SC_Iabq 8, 9 and 60, each site species gets its reference charge as Spcz, so
                ' later sums of Spcz*C include site charges. A site whose index is 0 is left
                ' alone.
                If modGlodek.SC_Iabq(i) = 8 Or modGlodek.SC_Iabq(i) = 9 Or modGlodek.SC_Iabq(i) = 60 Then
                    For iq = 1 To modGlodek.SC_Nosurfsites(i)
                        ij = 1610 + iq + ((i - 1) * 20)
                        iadyy(ij)
                        siteindex(iq) = Iady

                        If siteindex(iq) <> 0 Then modGlodek.Spcz(siteindex(iq)) = modGlodek.SC_Refcharge(iq, i)
                    Next
                End If
            End If
        Next


        ' Surfaces 6 to 11 get counterion slot ids 1008 plus 2 per surface. Under Idom 5 they also
        ' get plane and gel-total components at (i+11)*100 + 3, +5 and 1799 + 100*(i-6). For
        ' surface 6 these are 1703, 1705 and 1799, the same id solve looks up for coln 6.
        For i As Integer = 6 To 11
            If modGlodek.SC_Solcon(i) > 10 ^ -310 Then
                If modGlodek.DL_Counterionvalue(i) = 1 Then
                    ij = 1008 + ((i - 6) * 2)
                    iadxx(ij)
                    modGlodek.DL_M998(i) = Iadx
                    If modGlodek.Idom = 5 Then
                        elsplu = ij + 1
                        iadxx(elsplu)
                        modGlodek.DL_M999(i) = Iadx

                    End If
                End If

                mCnvft(i) = modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i) / modGlodek.SC_Fcc
                If modGlodek.Idom = 5 Then
                    ij = ((i + 11) * 100) + 3
                    iadxx(ij)
                    mM0(i) = Iadx
                    elsplu = ij + 2
                    iadxx(elsplu)
                    mM2(i) = Iadx
                    ij = 1799 + ((i - 6) * 100)
                    iadxx(ij)
                    modGlodek.SHM_M1398(i) = Iadx
                End If
            End If
        Next

L5:
        For i As Integer = 1 To 5

            If modGlodek.SC_Solcon(i) > 10 ^ -310 Then
                ' Potentials are recomputed from the current Gx on every call, including those
                ' that skip setup.
                mPsi0(i) = -modGlodek.Econv * modGlodek.Gx(mM0(i))
                If modGlodek.SC_Iads(i) = 3 Or modGlodek.SC_Iads(i) = 6 Then
                    mPsib(i) = -modGlodek.Econv * modGlodek.Gx(mM1(i))
                    mPsid(i) = -modGlodek.Econv * modGlodek.Gx(mM2(i))
                ElseIf modGlodek.SC_Iads(i) = 5 Then
                    mPsid(i) = -modGlodek.Econv * modGlodek.Gx(mM2(i))
                End If


                If modGlodek.DL_PermanentInt = True And modGlodek.SC_Iads(i) <> 99 And modGlodek.Xmu > 0 Then
                    mPsip(i) = mLambda * arcsinh(mRop(i) / (2 * modGlodek.Xmu))                  ' calculation of electrical potential (Psi_o)
                    mSigfix(i) = mSign(i) * modGlodek.SC_Eep * Math.Sqrt(1000.0# * modGlodek.Xmu * (cosh(2 * mW * mPsi0(i)) - cosh(2 * mW * mPsip(i))) + -1000 * mRop(i) / 2 * 2 * mW * (mPsi0(i) - mPsip(i))) ' One Pore Filled with Permanent Water Molecules
                    ' mSigrest is the part of the permanent-charge density, T*Fcc/(Solcon*Ssa),
                    ' not carried by mSigfix. SC_Particlecharge adds it to the diffuse charge.
                    mSigrest(i) = modGlodek.T(modGlodek.DL_M40(i)) * modGlodek.SC_Fcc / (modGlodek.SC_Solcon(i) * modGlodek.SC_Ssa(i)) - mSigfix(i)
                End If

                ' This must follow the potential updates above, because the shape correction reads
                ' mPsi0 or mPsid.
                SC_shapecorrection(i)
                ' Type 2 is a single capacitor: sigma0 = Cap1*psi0. Example: Cap1 1.2 and psi0
                ' 0.05 give 0.06, which mCnvft turns into T(mM0).
                If modGlodek.SC_Iads(i) = 2 Then
                    mSig0(i) = mPsi0(i) * modGlodek.SC_Cap1(i)
                    modGlodek.T(mM0(i)) = mSig0(i) * mCnvft(i)

                ElseIf modGlodek.SC_Iads(i) = 3 Then
                    ' Type 3 uses capacitors between planes 0 and b (Cap1) and between d and b
                    ' (Cap2). sigb is set so the three charges sum to zero, and T(mM1) follows the
                    ' same rule.
                    mSig0(i) = modGlodek.SC_Cap1(i) * (mPsi0(i) - mPsib(i))
                    mSigd(i) = modGlodek.SC_Cap2(i) * (mPsid(i) - mPsib(i))
                    mSigb(i) = -mSig0(i) - mSigd(i)
                    modGlodek.T(mM0(i)) = mSig0(i) * mCnvft(i)
                    modGlodek.T(mM2(i)) = mSigd(i) * mCnvft(i)
                    modGlodek.T(mM1(i)) = -modGlodek.T(mM0(i)) - modGlodek.T(mM2(i))

                ElseIf modGlodek.SC_Iads(i) = 4 Then
                    mSig0(i) = mShapecorr(i) * modGlodek.SC_Ee * Math.Sqrt(modGlodek.Xmu) * sinh(mW * mPsi0(i))  ' Formulation for a diffuse charge layer in proximity to a charged particle; uncoated surface
                    mSigddl(i) = -mSig0(i)
                    modGlodek.T(mM0(i)) = mSig0(i) * mCnvft(i)
                    ' With permanent charge, mSigfix is added to the zero-plane charge.
                    If modGlodek.DL_PermanentSurf = True Or modGlodek.DL_PermanentInt = True Then
                        modGlodek.T(mM0(i)) = (mSig0(i) + mSigfix(i)) * mCnvft(i)
                    End If
                ElseIf modGlodek.SC_Iads(i) = 5 Then
                    ' Type 5: sig0 comes from the capacitor between planes 0 and d, and sigd
                    ' closes the balance with the diffuse charge. T(mM0) subtracts the site
                    ' species' reference charges; because of mCnvft, that term is simply sum.
                    ' Example: sites of charge -1 and +1 with totals 3e-4 and 1e-4 give sum -2e-4,
                    ' which raises T(mM0) by 2e-4.
                    mSig0(i) = (mPsi0(i) - mPsid(i)) * modGlodek.SC_Cap1(i)
                    mSigddl(i) = -modGlodek.SC_Ee * mShapecorr(i) * Math.Sqrt(modGlodek.Xmu) * sinh(mW * mPsid(i))    ' Formulation for a diffuse charge layer in proximity to a charged particle; uncoated surface
                    mSigd(i) = -mSig0(i) - mSigddl(i)
                    sum = 0
                    For iq = 1 To modGlodek.SC_Nosurfsites(i)
                        ij = 1610 + (iq + (i - 1) * 20)
                        iadxx(ij)
                        siteindex(iq) = Iadx
                        sum += modGlodek.SC_Refcharge(iq, i) * modGlodek.T(siteindex(iq))

                    Next
                    modGlodek.T(mM0(i)) = mCnvft(i) * (mSig0(i) - (modGlodek.SC_Fcc * sum / (modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i))))
                    If modGlodek.DL_PermanentSurf = True Or modGlodek.DL_PermanentInt = True Then
                        modGlodek.T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - (modGlodek.SC_Fcc * sum / (modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i))))
                    End If
                    modGlodek.T(mM2(i)) = mSigd(i) * mCnvft(i)
                ElseIf modGlodek.SC_Iads(i) = 6 Then
                    mSig0(i) = modGlodek.SC_Cap1(i) * (mPsi0(i) - mPsib(i))
                    mSigddl(i) = -modGlodek.SC_Ee * mShapecorr(i) * Math.Sqrt(modGlodek.Xmu) * sinh(mW * mPsid(i))    ' Formulation for a diffuse charge layer in proximity to a charged particle; uncoated surface
                    Dim En As Double = modGlodek.SC_Cap2(i) * (mPsid(i) - mPsib(i))
                    mSigd(i) = En - mSigddl(i)
                    mSigb(i) = -mSig0(i) - En
                    If Math.Abs(mSigb(i)) < 10 ^ -10 Then mSigb(i) = 0
                    sum = 0
                    For iq = 1 To modGlodek.SC_Nosurfsites(i)
                        ij = 1610 + (iq + (i - 1) * 20)
                        iadxx(ij)
                        siteindex(iq) = Iadx
                        sum += modGlodek.SC_Refcharge(iq, i) * modGlodek.T(siteindex(iq))

                    Next

                    modGlodek.T(mM0(i)) = mCnvft(i) * (mSig0(i) - (modGlodek.SC_Fcc * sum / (modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i))))
                    If modGlodek.DL_PermanentSurf = True Or modGlodek.DL_PermanentInt = True Then
                        modGlodek.T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - (modGlodek.SC_Fcc * sum / (modGlodek.SC_Ssa(i) * modGlodek.SC_Solcon(i))))
                    End If
                    modGlodek.T(mM2(i)) = En * mCnvft(i)    ' Head group layer for inner Helmholtz plane
                    En = mSig0(i) * mCnvft(i)
                    modGlodek.T(mM1(i)) = -En - modGlodek.T(mM2(i))
                    If mSigb(i) = 0 Then
                        modGlodek.T(mM1(i)) = 0
                    End If
                End If


            End If

        Next

        ' Surfaces 6 to 11 (outside Idom 6) use the two-plane form. mSigd equals -mSig0 - mSigddl
        ' algebraically, and it is snapped to 0 when smaller than 1e-7 of |mSigddl - mSig0|.
        For i As Integer = 6 To 11
            If modGlodek.SC_Solcon(i) > 10 ^ -310 And modGlodek.Idom <> 6 Then
                mPsi0(i) = -modGlodek.Econv * modGlodek.Gx(mM0(i))
                mPsid(i) = -modGlodek.Econv * modGlodek.Gx(mM2(i))
                SC_shapecorrection(i)
                mSig0(i) = (mPsi0(i) - mPsid(i)) * modGlodek.SC_Cap1(i)
                mSigddl(i) = -modGlodek.SC_Ee * mShapecorr(i) * Math.Sqrt(modGlodek.Xmu) * (sinh(mW * mPsid(i)))   ' Formulation for a diffuse charge layer in proximity to a charged particle; uncoated surface
                mSigd(i) = (mPsid(i) - mPsi0(i)) * modGlodek.SC_Cap1(i) + modGlodek.SC_Ee * mShapecorr(i) * Math.Sqrt(modGlodek.Xmu) * sinh(mW * mPsid(i))
                If Math.Abs(mSigd(i)) < 10 ^ -7 * Math.Abs(mSigddl(i) - mSig0(i)) Then mSigd(i) = 0
                modGlodek.T(mM0(i)) = mSig0(i) * mCnvft(i)
                modGlodek.T(mM2(i)) = mSigd(i) * mCnvft(i)

            End If
        Next

        ' Counterion totals need mSigddl and mSigrest from above, so this call must follow the
        ' charge loops.
        Call SC_Particlecharge(sumnegcharge, sumposcharge)


        'Charge balance optimization
        If modGlodek.Idom = 6 Then     'If at least one surface species is present, count diffuse layer charge for chargebalance
            ' For Idom 6, each surface 6 to 11 gets a negative-charge total of -sum Spcz*C over
            ' its Idy ranges. Species of charge -1 at 1e-4 and -2 at 5e-5 give 2e-4. The total is
            ' written to T of the counterion slot, with 0 replaced by 1e-16.
            For i As Integer = 6 To 11
                If modGlodek.SC_Solcon(i) > 10 ^ -16 Then

                    sumnegcharge(i) = 0
                    sumposcharge(i) = 0


                    For j As Integer = 1 To nc

                        If i = 6 Then
                            If modGlodek.Idy(j) > 13410000 And modGlodek.Idy(j) < 13429999 Or (modGlodek.Idy(j) >= 1341 And modGlodek.Idy(j) <= 1342) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        ElseIf i = 7 Then
                            If modGlodek.Idy(j) > 13430000 And modGlodek.Idy(j) < 13449999 Or (modGlodek.Idy(j) >= 1343 And modGlodek.Idy(j) <= 1344) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        ElseIf i = 8 Then
                            If modGlodek.Idy(j) > 13510000 And modGlodek.Idy(j) < 13529999 Or (modGlodek.Idy(j) >= 1351 And modGlodek.Idy(j) <= 1352) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        ElseIf i = 9 Then
                            If modGlodek.Idy(j) > 13530000 And modGlodek.Idy(j) < 13549999 Or (modGlodek.Idy(j) >= 1353 And modGlodek.Idy(j) <= 1354) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        ElseIf i = 10 Then
                            If modGlodek.Idy(j) > 13610000 And modGlodek.Idy(j) < 13629999 Or (modGlodek.Idy(j) >= 1361 And modGlodek.Idy(j) <= 1362) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        ElseIf i = 11 Then
                            ' Taking account the charge of protons/ positively charged species
                            If modGlodek.Idy(j) > 13630000 And modGlodek.Idy(j) < 13649999 Or (modGlodek.Idy(j) >= 1363 And modGlodek.Idy(j) <= 1364) Then
                                sumnegcharge(i) = sumnegcharge(i) - modGlodek.Spcz(j) * modGlodek.C(j)
                            End If
                        End If
                    Next
                    If modGlodek.DL_M998(i) > 0 Then
                        modGlodek.T(modGlodek.DL_M998(i)) = sumnegcharge(i)
                        If modGlodek.T(modGlodek.DL_M998(i)) = 0.0 Then modGlodek.T(modGlodek.DL_M998(i)) = 1.0E-16
                    End If

                End If


            Next
        End If
        ' Gel charges for Idom 5 are set after the surface charges. SHM_Gelcharge also reads
        ' mOscillation from solve.
        If modGlodek.Idom = 5 Then Call SHM_Gelcharge(nc)

    End Sub



    ''' <summary>
    ''' Plain exponential form. Beyond about |U5| = 709, Math.Exp overflows to infinity.
    ''' </summary>
    Function sinh(ByRef U5 As Double) As Double
        sinh = (Math.Exp(U5) - Math.Exp(-U5)) / 2
    End Function

    ''' <summary>
    ''' Same exponential form as sinh, with the same overflow limit. Its value is at least 1, which
    ''' the sphere shape formula relies on when it takes ln(cosh).
    ''' </summary>
    Function cosh(ByRef U5 As Double) As Double
        cosh = (Math.Exp(U5) + Math.Exp(-U5)) / 2
    End Function

    ''' <summary>
    ''' Adds the surface-balance parts that are not in T. Each T enters the residual with a minus
    ''' sign, and dPsi/dX = -mLambda/X. So each derivative term is +(dSigma/dPsi)*mLambda/X*mCnvft:
    ''' a capacitor contributes its Cap, and the diffuse charge contributes
    ''' mW*Ee*sqrt(Xmu)*cosh(mW*psi).
    ''' </summary>
    Sub SC_adsorb2()
        Dim kchrg As Integer
        For kchrg = 1 To 11
            If modGlodek.SC_Solcon(kchrg) > 10 ^ -310 Then
                ' Types 3 and 6 keep the diffuse charge out of T(mM2), so it is added to that
                ' row's residual here. Type 5 already carries it in T(mM2) through mSigd.
                If modGlodek.SC_Iads(kchrg) = 3 Or modGlodek.SC_Iads(kchrg) = 6 Then
                    my(mM2(kchrg)) = my(mM2(kchrg)) + (-modGlodek.SC_Ee * mShapecorr(kchrg) * Math.Sqrt(modGlodek.Xmu)) * sinh(mW * mPsid(kchrg)) * mCnvft(kchrg)
                End If
            End If
        Next

        ' Type 5 gets diagonal and cross terms between planes 0 and d from Cap1, plus the diffuse
        ' derivative on the d row. Types 3 and 6 couple planes 0 and b through Cap1 and b and d
        ' through Cap2, so b's diagonal gets Cap1 + Cap2.
        For kchrg = 1 To 11
            If modGlodek.SC_Solcon(kchrg) > 10 ^ -310 Then
                If modGlodek.SC_Iads(kchrg) = 2 Then
                    modGlodek.Z(mM0(kchrg), mM0(kchrg)) = modGlodek.Z(mM0(kchrg), mM0(kchrg)) + (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                ElseIf modGlodek.SC_Iads(kchrg) = 5 Then
                    modGlodek.Z(mM0(kchrg), mM0(kchrg)) = modGlodek.Z(mM0(kchrg), mM0(kchrg)) + (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM0(kchrg), mM2(kchrg)) = modGlodek.Z(mM0(kchrg), mM2(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM2(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM0(kchrg)) = modGlodek.Z(mM2(kchrg), mM0(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM2(kchrg)) = modGlodek.Z(mM2(kchrg), mM2(kchrg)) + (modGlodek.SC_Cap1(kchrg) + mW * modGlodek.SC_Ee * Math.Sqrt(modGlodek.Xmu) * cosh(mW * mPsid(kchrg))) * mLambda / modGlodek.X(mM2(kchrg)) * mCnvft(kchrg)

                ElseIf modGlodek.SC_Iads(kchrg) = 6 Then
                    modGlodek.Z(mM0(kchrg), mM0(kchrg)) = modGlodek.Z(mM0(kchrg), mM0(kchrg)) + (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM2(kchrg)) = modGlodek.Z(mM1(kchrg), mM2(kchrg)) - (modGlodek.SC_Cap2(kchrg) * mLambda / modGlodek.X(mM2(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM1(kchrg)) = modGlodek.Z(mM2(kchrg), mM1(kchrg)) - (modGlodek.SC_Cap2(kchrg) * mLambda / modGlodek.X(mM1(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM2(kchrg)) = modGlodek.Z(mM2(kchrg), mM2(kchrg)) + (modGlodek.SC_Cap2(kchrg) + mW * modGlodek.SC_Ee * Math.Sqrt(modGlodek.Xmu) * cosh(mW * mPsid(kchrg))) * mLambda / modGlodek.X(mM2(kchrg)) * mCnvft(kchrg)
                    modGlodek.Z(mM0(kchrg), mM1(kchrg)) = modGlodek.Z(mM0(kchrg), mM1(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM1(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM0(kchrg)) = modGlodek.Z(mM1(kchrg), mM0(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM1(kchrg)) = modGlodek.Z(mM1(kchrg), mM1(kchrg)) + (modGlodek.SC_Cap1(kchrg) + modGlodek.SC_Cap2(kchrg)) * mLambda / modGlodek.X(mM1(kchrg)) * mCnvft(kchrg)

                ElseIf modGlodek.SC_Iads(kchrg) = 3 Then

                    modGlodek.Z(mM0(kchrg), mM0(kchrg)) = modGlodek.Z(mM0(kchrg), mM0(kchrg)) + (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM2(kchrg)) = modGlodek.Z(mM1(kchrg), mM2(kchrg)) - (modGlodek.SC_Cap2(kchrg) * mLambda / modGlodek.X(mM2(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM1(kchrg)) = modGlodek.Z(mM2(kchrg), mM1(kchrg)) - (modGlodek.SC_Cap2(kchrg) * mLambda / modGlodek.X(mM1(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM2(kchrg), mM2(kchrg)) = modGlodek.Z(mM2(kchrg), mM2(kchrg)) + (modGlodek.SC_Cap2(kchrg) + mW * modGlodek.SC_Ee * Math.Sqrt(modGlodek.Xmu) * cosh(mW * mPsid(kchrg))) * mLambda / modGlodek.X(mM2(kchrg)) * mCnvft(kchrg)
                    modGlodek.Z(mM0(kchrg), mM1(kchrg)) = modGlodek.Z(mM0(kchrg), mM1(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM1(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM0(kchrg)) = modGlodek.Z(mM1(kchrg), mM0(kchrg)) - (modGlodek.SC_Cap1(kchrg) * mLambda / modGlodek.X(mM0(kchrg))) * mCnvft(kchrg)
                    modGlodek.Z(mM1(kchrg), mM1(kchrg)) = modGlodek.Z(mM1(kchrg), mM1(kchrg)) + (modGlodek.SC_Cap1(kchrg) + modGlodek.SC_Cap2(kchrg)) * mLambda / modGlodek.X(mM1(kchrg)) * mCnvft(kchrg)

                ElseIf modGlodek.SC_Iads(kchrg) = 4 Then
                    ' Type 4 has a single diffuse plane, so only the derivative at psi0 is added.
                    modGlodek.Z(mM0(kchrg), mM0(kchrg)) = modGlodek.Z(mM0(kchrg), mM0(kchrg)) + (mW * modGlodek.SC_Ee * Math.Sqrt(modGlodek.Xmu) * cosh(mW * mPsi0(kchrg))) * mLambda / modGlodek.X(mM0(kchrg)) * mCnvft(kchrg)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies plane potentials, times 1000, into Sweepvalue for each output column whose Coname
    ''' starts with Psi. The surface number is the single character at position 7, so it must be a
    ''' digit and only surfaces 1 to 9 can match. The letter after Psi- picks the plane. Example: a
    ''' potential of 0.0123 is stored as 12.3.
    ''' </summary>
    Sub SC_adsprnt()
        Dim kg, mg As Integer

        For kg = 1 To 11
            If modGlodek.SC_Solcon(kg) > 10 ^ -310 Or modGlodek.SC_Iabq(kg) = 99 Then
                For ia As Integer = 1 To Countess
                    If Left(Coname(ia), 3) = "Psi" Then
                        mg = CInt(Mid(Coname(ia), 7, 1))
                        If mg = kg Then
                            If Left(Coname(ia), 5) = "Psi-o" Then
                                Sweepvalue(ia) = 1000 * mPsi0(kg)
                            ElseIf Left(Coname(ia), 5) = "Psi-b" Then
                                Sweepvalue(ia) = 1000 * mPsib(kg)
                            ElseIf Left(Coname(ia), 5) = "Psi-d" Then
                                Sweepvalue(ia) = 1000 * mPsid(kg)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the target of the component with id 140 from the current species. The Static table
    ''' of species and weights is read from alk.vdb at Iter 0 and kept between calls, along with
    ''' alkconc0, twice the starting target. For Icoralk 2 from Iter 1, temperature and ionic
    ''' strength set the Alkfct weights of seven species first.
    ''' </summary>
    Sub alkcor()
        Static dg(100) As Double
        Static g(100) As Integer
        Static nrt As Integer
        Static alkconc0 As Double
        Dim U1 As Double
        Dim ds As Double
        Dim ftemp As Double
        Dim x1, x2 As Double
        Dim fact As Double
        Dim intrs As Double
        Dim ka As Integer
        Dim ia As Integer
        Dim k As Integer
        Dim ca, lams As Integer
        Dim lam As Integer
        Dim ce As Integer
        Dim de As Integer
        Dim fe As Integer
        Dim chks As Integer
        Dim U2 As Integer
        Dim nspecies As Integer
        iadxx(140)
        ka = Iadx
        iadyy(140)
        ca = Iady
        iadyy(3301401)
        de = Iady

        If modGlodek.Icoralk = 2 And modGlodek.Iter >= 1 Then
            iadyy(3301400)
            ce = Iady
            iadyy(5001400)
            fe = Iady
            iadyy(5001401)
            chks = Iady
            iadyy(1501401)
            lam = Iady
            iadyy(1501400)
            lams = Iady
            ds = Math.Sqrt(modGlodek.Xmu)
            ftemp = modGlodek.Tempk - 273.16
            ' ftemp falls into a 5-degree bracket between 0 and 40. x2 is the quadratic in
            ' sqrt(Xmu) at the bracket's low end, x1 the one at its high end, and fact the
            ' position in between. Example: ftemp 22 and ds 0.1 give x2 0.0142475, x1 0.0152629,
            ' fact 0.4 and U1 0.0146537. Outside 0 to 40, x1, x2 and fact stay 0, so U1 is 0.
            If ftemp >= 0 And ftemp <= 5 Then
                x2 = -0.0016693 * ds ^ 2 + 0.0077376 * ds + 0.0083237
                x1 = -0.0019454 * ds ^ 2 + 0.0089764 * ds + 0.0095942
                fact = (ftemp - 0) / (5 - 0)
            ElseIf ftemp > 5 And ftemp <= 10 Then
                x2 = -0.0019454 * ds ^ 2 + 0.0089764 * ds + 0.0095942
                x1 = -0.0022202 * ds ^ 2 + 0.010197 * ds + 0.010825
                fact = (ftemp - 5) / (5)
            ElseIf ftemp > 10 And ftemp <= 15 Then
                x2 = -0.0022202 * ds ^ 2 + 0.010197 * ds + 0.010825
                x1 = -0.0024859 * ds ^ 2 + 0.011367 * ds + 0.01198
                fact = (ftemp - 10) / (5)
            ElseIf ftemp > 15 And ftemp <= 20 Then
                x2 = -0.0024859 * ds ^ 2 + 0.011367 * ds + 0.01198
                x1 = -0.0027362 * ds ^ 2 + 0.012459 * ds + 0.013029
                fact = (ftemp - 15) / (5)
            ElseIf ftemp > 20 And ftemp <= 25 Then
                x2 = -0.0027362 * ds ^ 2 + 0.012459 * ds + 0.013029
                x1 = -0.0029625 * ds ^ 2 + 0.013445 * ds + 0.013948
                fact = (ftemp - 20) / (5)
            ElseIf ftemp > 25 And ftemp <= 30 Then
                x2 = -0.0029625 * ds ^ 2 + 0.013445 * ds + 0.013948
                x1 = -0.0031628 * ds ^ 2 + 0.014311 * ds + 0.014719
                fact = (ftemp - 25) / (5)
            ElseIf ftemp > 30 And ftemp <= 35 Then
                x2 = -0.0031628 * ds ^ 2 + 0.014311 * ds + 0.014719
                x1 = -0.0033343 * ds ^ 2 + 0.015043 * ds + 0.015333
                fact = (ftemp - 30) / (5)
            ElseIf ftemp > 35 And ftemp <= 40 Then
                x2 = -0.0033343 * ds ^ 2 + 0.015043 * ds + 0.015333
                x1 = -0.0034752 * ds ^ 2 + 0.015635 * ds + 0.015782
                fact = (ftemp - 35) / (5)

            End If

            U1 = fact * x1 + (1 - fact) * x2

            ' The weights come out as 1 - U1, 2 - U1 or -U1; for U1 0.0146537 these are 0.98535,
            ' 1.98535 and -0.01465.
            modGlodek.Alkfct(ce) = 1 - (U1)

            modGlodek.Alkfct(ca) = 1 + (1 - U1)
            modGlodek.Alkfct(de) = -U1
            modGlodek.Alkfct(fe) = 1 + (1 - U1)
            modGlodek.Alkfct(chks) = 1 - (U1)
            modGlodek.Alkfct(lam) = 1 + (1 - U1)
            modGlodek.Alkfct(lams) = 1 - (U1)
        End If
        ' Both branches store twice the starting target in alkconc0 and set Alkfct(ca) to 2 at
        ' Iter 0. The first needs Iprob 1 and no Alkoptin; the second needs Alkoptin ir.
        If modGlodek.Alkoptin = Nothing And modGlodek.Iter = 0 And modGlodek.Iprob = 1 Then
            alkconc0 = modGlodek.T(ka) * 2
            modGlodek.Alkfct(ca) = 2
        ElseIf modGlodek.Alkoptin = "ir" And modGlodek.Iter = 0 Then
            alkconc0 = modGlodek.T(ka) * 2
            modGlodek.Alkfct(ca) = 2

        End If
        ' intrs sums C*(Alkfct - a(ia,ka)) over species whose weight is at least 1e-5, so negative
        ' weights such as -U1 are left out here. C(de) is added separately below.
        intrs = 0
        nspecies = modGlodek.Nn(1) + modGlodek.Nn(2)
        For ia = 1 To nspecies
            If modGlodek.Alkfct(ia) < 10 ^ -5 Then
                GoTo 200
            End If
            intrs += modGlodek.C(ia) * (modGlodek.Alkfct(ia) - modGlodek.a(ia, ka))
200:    Next ia

        ' The file holds one header field, then up to 100 id, name and value triples, ended by id
        ' 0. Ids for which iadyy gives no index above 0 are dropped, and nrt keeps the count of
        ' those kept.
        ChDir(modGlodek.Rundirectory2)
        If modGlodek.Iter = 0 Then
            Dim gsm As Double
            Dim nameprint As String
            ia = 0
            FileOpen(10, modGlodek.Rundirectory2 & "\alk.vdb", OpenMode.Input)
            Input(10, nameprint)

            For j As Integer = 1 To 100
                Input(10, k)
                Input(10, nameprint)
                Input(10, gsm)

                If k = 0 Then Exit For
                Call iadyy(k)
                U2 = Iady
                If U2 > 0 Then
                    ia += 1
                    g(ia) = U2
                    dg(ia) = gsm
                End If
            Next j
            FileClose(10)
            nrt = ia
        End If

        ' Noncrb is the weighted sum over the listed species, skipping any C whose size reaches
        ' 1e37.
        modGlodek.Noncrb = 0
        If nrt = 0 Then Exit Sub
        For ia = 1 To nrt
            If Math.Abs(modGlodek.C(g(ia))) < 1.0E+37 Then
                modGlodek.Noncrb += modGlodek.C(g(ia)) * dg(ia)
            End If
        Next ia

        ' The new target is alkconc0 - intrs - Noncrb + C(de). If a term has reached 1e37, the
        ' starting value is used instead.
        If intrs < 1.0E+37 And modGlodek.C(de) < 1.0E+37 Then
            modGlodek.T(ka) = alkconc0 - intrs - modGlodek.Noncrb + modGlodek.C(de)
        Else
            modGlodek.T(ka) = alkconc0
        End If

    End Sub

    ''' <summary>
    ''' Applies the Newton step that simq left in my: X(i) -= mYfacex*mYfact*my(i) for each solved
    ''' component, then Gx = log10(X). mYfact is chosen on each call, and later assignments override
    ''' earlier ones. Inside the loop, the diffuse-layer branch picks it per component from Iter and
    ''' citer, which is solve's ij.
    ''' </summary>
    Sub newx(ByRef citer As Integer, ByRef namnchange As String, ByRef resid() As Double)
        Dim i As Integer
        Dim alkalinityepass As Boolean
        Dim waterchargeoptimize As Boolean
        Dim chargestart As Integer
        Dim chargeend As Integer
        Dim q As Integer

        mYfact = 1
        ' For Idom 5, waterchargeoptimize is False when the Nn(3) block contains the Idy 330
        ' species.
        If modGlodek.Idom = 5 Then
            waterchargeoptimize = True
            chargestart = modGlodek.Nn(1) + modGlodek.Nn(2) + 1
            chargeend = modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3)
            ' If charge balance is fully optimized already, do not change gainesthomas parameter.
            For i = chargestart To chargeend
                If modGlodek.Idy(i) = 330 Then
                    waterchargeoptimize = False
                End If
            Next
        End If
        For i = 1 To modGlodek.Nn(1)
            If modGlodek.Tdissolved(i) = "t" Then alkalinityepass = True
        Next

        q = modGlodek.Nnn - modGlodek.Nn(3) - modGlodek.Nn(4)
        If modGlodek.Iter = 1 Then
            mYfact = 1
            mYfactkoll = False
        End If
        ' Overrides apply in order: Temkin 0.1, long charge-optimised runs 0.25, then Idom 5
        ' aqueous runs 0.3.
        If modGlodek.Isomodeltype = "Temkin" Then mYfact = 0.1  'Due to logarithms in Temkin model value should be low
        If modGlodek.Iter > 1000 And modGlodek.Chargeoption = True And modGlodek.Idom <> 5 And modGlodek.Idom <> 6 Then mYfact = 0.25
        If modGlodek.Idom = 5 And modGlodek.SHM_Mode = "Aqueous" And (waterchargeoptimize = True Or modGlodek.Chargeoption = True) Then
            mYfact = 0.3

        ElseIf modGlodek.Idom = 5 And modGlodek.SHM_Mode = "Aqueous" And modGlodek.Iter > 500 And modGlodek.Kkdav <> 3 Then
            mYfact = 0.3

        End If
        For i = 1 To q
            ' Diffuse-layer or suspension runs outside Idom 6 step at 0.3 for the first 50
            ' iterations, or until 10 iterations after the last ij reset. After that: 0.35 to 0.44
            ' for Idom 5 with surface 1 present, 1 for other models while citer is under 300, and
            ' 0.35 or 0.32 otherwise.
            If (modGlodek.DL_Diffuse = True Or (modGlodek.Idom = 5 And modGlodek.SHM_Mode = "Suspension")) And modGlodek.Idom <> 6 Then
                If modGlodek.Iter < 50 Or citer < 10 Then
                    mYfact = 0.3
                Else
                    If modGlodek.Idom = 5 And modGlodek.DL_Diffuse = True And modGlodek.SC_Solcon(1) > 10 ^ -310 And citer < 200 Then
                        mYfact = 0.35
                    ElseIf modGlodek.Idom = 5 And modGlodek.DL_Diffuse = True And modGlodek.SC_Solcon(1) > 10 ^ -310 And citer < 500 Then
                        mYfact = 0.36
                    ElseIf modGlodek.Idom = 5 And modGlodek.DL_Diffuse = True And modGlodek.SC_Solcon(1) > 10 ^ -310 Then
                        mYfact = 0.44
                    ElseIf citer < 300 And modGlodek.Idom <> 5 And modGlodek.Idom <> 6 Then
                        mYfact = 1
                    Else
                        If citer < 400 Then mYfact = 0.35
                        If citer >= 400 Then mYfact = 0.32
                    End If
                    ' With no Nn(4) or Nn(5) entries, if the worst-row excess (solve's iary) grew
                    ' over two iterations while citer is under 300, component 1's step is halved.
                    ' Each later component sets mYfact again before its own step.
                    If modGlodek.Nn(4) + modGlodek.Nn(5) = 0 Then
                        If resid(modGlodek.Iter) > resid(modGlodek.Iter - 2) And i = 1 And citer < 300 Then
                            If mYfactkoll = False Then mYfactkoll = True
                            If mYfactkoll = True Then
                                mYfact = mYfact * 0.5
                            End If
                        End If
                    End If
                End If

                modGlodek.X(i) = modGlodek.X(i) - mYfacex * mYfact * my(i)

            Else
                modGlodek.X(i) = modGlodek.X(i) - mYfacex * mYfact * my(i)

            End If

            ' A step that drives X(i) negative is replaced by (X + my)/Cnv_fact. With a damping
            ' product of 1, that is the previous X divided by Cnv_fact. Example: X 1e-5, my 3e-5,
            ' product 1: X becomes -2e-5, then 1e-5/Cnv_fact.
            If modGlodek.X(i) <= -10 ^ -310 Then
                modGlodek.X(i) = (modGlodek.X(i) + my(i)) / modGlodek.Cnv_fact
                ' An X this close to zero gets Gx 0. solve's check at the next iteration then sees
                ' the small X and restarts or stops.
                If Math.Abs(modGlodek.X(i)) <= 10 ^ -310 Then
                    modGlodek.Gx(i) = 0
                Else
                    modGlodek.Gx(i) = Log10(modGlodek.X(i))
                End If
            Else
                If Math.Abs(modGlodek.X(i)) <= 10 ^ -310 Then
                    modGlodek.Gx(i) = 0
                Else
                    modGlodek.Gx(i) = Log10(modGlodek.X(i))
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Natural log divided by ln 10. As with Math.Log, 0 gives -infinity and a negative argument
    ''' gives NaN.
    ''' </summary>
    Function Log10(ByRef U5 As Double) As Double
        Log10 = Math.Log(U5) / Math.Log(10)
    End Function


    ''' <summary>
    ''' Sets mShapecorr(i), which scales the diffuse-layer charge of a curved surface. It uses the
    ''' potential that drives the diffuse charge in SC_adsorb1: mPsi0 for type 4, mPsid otherwise.
    ''' Shapes other than Plane, Cylinder and Sphere leave the stored value unchanged.
    ''' </summary>
    Sub SC_shapecorrection(ByRef i As Integer)
        Dim mFs As Double
        Dim mConst As Double
        Dim mik0 As Double
        Dim mPsi As Double
        Dim arg As Double
        Dim besselratio As Double
        Dim term1 As Double
        Dim term2 As Double

        'Plane has ShapeCorr=1.  No need to compute.
        If modGlodek.SC_Shape(i) = "Plane" Then
            mShapecorr(i) = 1
            Exit Sub
        End If


        'Check to see whether there is any ionic strength.
        If modGlodek.Xmu = 0 Then
            mShapecorr(i) = 1
            Exit Sub
        End If


        'Compute shape correction for diffuse charge layer potential.
        mFs = modGlodek.SC_Radius(i) / 1000000000    'Convert radius to meters.
        If modGlodek.SC_Iads(i) = 4 Then
            mPsi = mPsi0(i)
        Else
            mPsi = mPsid(i)
        End If

        ' mik0 is the dimensionless product of the radius and mConst, which grows with the square
        ' root of ionic strength. It is the argument of both Bessel functions.
        mConst = Math.Sqrt(2 * modGlodek.Xmu * 1000000 * modGlodek.SC_Fcc ^ 2 / (modGlodek.SC_Ere0 * modGlodek.Rj * modGlodek.Tempk))
        mik0 = mConst * mFs
        arg = mW * mPsi

        ' Cylinder: sqrt(1 + sech^2(arg/2)*((K1/K0)^2 - 1)). As the potential grows, sech^2 falls
        ' and the factor tends to 1.
        If modGlodek.SC_Shape(i) = "Cylinder" Then
            besselratio = SC_Besk0(mik0) / SC_Besk1(mik0)
            term1 = 1 / cosh(arg / 2) ^ 2
            term2 = 1 / besselratio ^ 2 - 1
            mShapecorr(i) = Math.Sqrt(1 + term1 * term2)
        ElseIf modGlodek.SC_Shape(i) = "Sphere" Then
            ' Sphere: sqrt(1 + 2/(mik0*cosh^2(arg/2)) + 8*ln(cosh(arg/2))/(mik0^2*sinh^2(arg))).
            ' At arg 0 this is 1 + 2/mik0 + 1/mik0^2, so mik0 = 2 gives sqrt(2.25) = 1.5.
            term1 = 2 / (mik0 * cosh(arg / 2) ^ 2)
            term2 = 8 * Math.Log(cosh(arg / 2)) / (mik0 ^ 2 * sinh(arg) ^ 2)
            ' Where cosh(arg / 2) rounds to 1 (potential near 0) the quotient gives 0/0 or 0; its limit is 1 / mik0 ^ 2.
            If cosh(arg / 2) = 1 Then term2 = 1 / mik0 ^ 2
            mShapecorr(i) = Math.Sqrt(1 + term1 + term2)
        End If


    End Sub

    ''' <summary>
    ''' Evaluates K0(x) by Horner's rule from the tables SC_Besselk0 fills, in four ranges. Below
    ''' 0.86: a series in x^2 with a log term. Up to 4.15: 14-coefficient steps in x - 5/x. Up to
    ''' 12.5: 15-coefficient steps in x. Above: an 8-coefficient form in 60/x, times
    ''' sqrt(60/x)*exp(-x). xk0 must be positive, because the first range takes its log.
    ''' </summary>
    Function SC_Besk0(ByRef xk0 As Double) As Double
        Dim ck0 As Double
        Dim bk0 As Double
        Dim inate As Integer
        If xk0 < 0.86 Then
            ck0 = xk0 ^ 2
            ' The first line evaluates the first eight coefficients. The second line reuses bk0 as
            ' the factor of -ln(x).
            bk0 = ((((((modGlodek.SC_Ak0(0) * ck0 + modGlodek.SC_Ak0(1)) * ck0 + modGlodek.SC_Ak0(2)) * ck0 + modGlodek.SC_Ak0(3)) * ck0 + modGlodek.SC_Ak0(4)) * ck0 + modGlodek.SC_Ak0(5)) * ck0 + modGlodek.SC_Ak0(6)) * ck0 + modGlodek.SC_Ak0(7)
            bk0 = ((((((modGlodek.SC_Ak0(8) * ck0 + modGlodek.SC_Ak0(9)) * ck0 + modGlodek.SC_Ak0(10)) * ck0 + modGlodek.SC_Ak0(11)) * ck0 + modGlodek.SC_Ak0(12)) * ck0 + modGlodek.SC_Ak0(13)) * ck0 + modGlodek.SC_Ak0(14)) * ck0 + modGlodek.SC_Ak0(15) - bk0 * Math.Log(xk0)
        ElseIf xk0 < 4.15 Then
            ' Example: x = 2 gives x - 5/x = -0.5, inate = Int(4.5) = 4, a local variable of 4 - 4
            ' + 0.5 = 0.5, and offset 56, the fifth block. Over 0.86 to 4.15 the step runs 0 to 7,
            ' matching the 112 entries, and the local variable stays in (0, 1].
            ck0 = xk0 - 5 / xk0
            inate = CInt(Int(ck0 + 5))
            ck0 = inate - 4 - ck0
            inate = inate * 14

            bk0 = ((((((((((((modGlodek.SC_Bk0(inate) * ck0 + modGlodek.SC_Bk0(inate + 1)) * ck0 + modGlodek.SC_Bk0(inate + 2)) * ck0 + modGlodek.SC_Bk0(inate + 3)) * ck0 + modGlodek.SC_Bk0(inate + 4)) * ck0 + modGlodek.SC_Bk0(inate + 5)) * ck0 + modGlodek.SC_Bk0(inate + 6)) * ck0 + modGlodek.SC_Bk0(inate + 7)) * ck0 + modGlodek.SC_Bk0(inate + 8)) * ck0 + modGlodek.SC_Bk0(inate + 9)) * ck0 + modGlodek.SC_Bk0(inate + 10)) * ck0 + modGlodek.SC_Bk0(inate + 11)) * ck0 + modGlodek.SC_Bk0(inate + 12)) * ck0 + modGlodek.SC_Bk0(inate + 13)
        ElseIf xk0 < 12.5 Then
            ' Example: x = 6.3 gives inate 6, a local variable of 0.7 and offset 30. Steps 4 to 12
            ' use offsets 0 to 120 of the 135 entries.
            inate = CInt(Int(xk0))
            ck0 = inate + 1 - xk0
            inate = 15 * (inate - 4)
            bk0 = (((((((((((((modGlodek.SC_Ck0(inate) * ck0 + modGlodek.SC_Ck0(inate + 1)) * ck0 + modGlodek.SC_Ck0(inate + 2)) * ck0 + modGlodek.SC_Ck0(inate + 3)) * ck0 + modGlodek.SC_Ck0(inate + 4)) * ck0 + modGlodek.SC_Ck0(inate + 5)) * ck0 + modGlodek.SC_Ck0(inate + 6)) * ck0 + modGlodek.SC_Ck0(inate + 7)) * ck0 + modGlodek.SC_Ck0(inate + 8)) * ck0 + modGlodek.SC_Ck0(inate + 9)) * ck0 + modGlodek.SC_Ck0(inate + 10)) * ck0 + modGlodek.SC_Ck0(inate + 11)) * ck0 + modGlodek.SC_Ck0(inate + 12)) * ck0 + modGlodek.SC_Ck0(inate + 13)) * ck0 + modGlodek.SC_Ck0(inate + 14)
        Else
            ' Example: x = 20 gives 60/x = 3 and offset 24. Above 12.5, 60/x stays under 4.8, so
            ' offsets run 0 to 32 of the 40 entries.
            ck0 = 60 / xk0
            inate = CInt(8 * Int(ck0))
            bk0 = (((((((modGlodek.SC_Dk0(inate) * ck0 + modGlodek.SC_Dk0(inate + 1)) * ck0 + modGlodek.SC_Dk0(inate + 2)) * ck0 + modGlodek.SC_Dk0(inate + 3)) * ck0 + modGlodek.SC_Dk0(inate + 4)) * ck0 + modGlodek.SC_Dk0(inate + 5)) * ck0 + modGlodek.SC_Dk0(inate + 6)) * ck0 + modGlodek.SC_Dk0(inate + 7)) * Math.Sqrt(ck0) * Math.Exp(-xk0)
        End If
        SC_Besk0 = bk0
    End Function

    ''' <summary>
    ''' Fills SC_Ak0, SC_Bk0, SC_Ck0 and SC_Dk0 for SC_Besk0, range by range, highest power first.
    ''' </summary>
    Sub SC_Besselk0()
        ' Ak0: the I0 series, then K0 + I0*ln(x), both in x^2. Bk0: K0 on each unit step of
        ' x - 5/x. Ck0: K0 on each unit step of x from 4 to 12. Dk0: K0(x)*exp(x)*sqrt(x/60) in
        ' 60/x. The last three interpolate K0 at Chebyshev nodes of each step.
        Dim ak0() As Double = {
            2.4028075495244395E-12, 4.709502797067901E-10, 6.781684027777778E-08, 6.781684027777777E-06, 0.00043402777777777775, 0.015625, 0.25, 1.0,
            6.508697838747355E-12, 1.2084261650077973E-09, 1.6271056104815983E-07, 1.4914719299260428E-05, 0.000846035090708223, 0.025248929932162694, 0.2789828789146031, 0.11593151565841245}
        ' Array.Copy needs SC_Ak0 to hold at least 16 entries. The copies below need room for 112,
        ' 135 and 40.
        Array.Copy(ak0, modGlodek.SC_Ak0, 16)
        Dim bk0() As Double = {
            -4.656221337958005E-13, 1.0386496422919841E-11, -1.0300940854040822E-10, 5.363688052292E-10, -2.1679098912152095E-10, -2.331603891202409E-08, 2.2557817943332318E-07, -9.232569407772435E-07, -3.3569097794502645E-06, 8.735506130600272E-05, -0.0006802120211164743, 0.0002743465478132344, 0.1003178716995391, 0.42102443824070834,
            4.1436488640955334E-12, -3.401951455734565E-11, 9.319696848015015E-12, 1.518451667166694E-09, -1.1364947475087053E-08, 2.061948341304198E-08, 3.0431016762560665E-07, -2.974973622145081E-06, 8.014366160176115E-06, 8.093752514968939E-05, -0.001035634654961282, 0.0028534806627578645, 0.09736963447406044, 0.32175066577856454,
            1.3938652359567283E-13, -8.30457985341057E-11, 9.470839153510327E-10, -3.584067506428347E-09, -9.500861328645216E-09, 1.5200527620602556E-07, -3.866322855113481E-07, -3.335034199179907E-06, 2.9359886690617873E-05, -1.1266401826475509E-05, -0.0012113572742432149, 0.006315897367370122, 0.08829179025012818, 0.22833982383240511,
            -3.298768208184855E-11, 4.3264486971272767E-10, -1.7475107662471963E-09, -3.240380927742736E-09, 4.739003521852981E-08, -1.192662675601746E-08, -1.3177859081598102E-06, 3.3873380154513463E-06, 3.2729835777066476E-05, -0.00018367283881478042, -0.0008283099645432155, 0.009551273222951486, 0.07223383211371927, 0.14753187103603405,
            8.021290634470088E-11, -7.039671942248428E-10, 7.929952658430761E-10, 1.1288088863493739E-08, -1.1353298550149386E-08, -3.034683667364425E-07, 3.2235849196356527E-07, 8.357560307913532E-06, -8.516962602159255E-06, -0.00025740175235213506, 0.0001246273401495511, 0.010683232869192082, 0.0515156900336374, 0.08546586295354489,
            -8.632604601250549E-11, 5.200229029335804E-10, 7.54839265381829E-10, -6.394500320281367E-09, -4.1973405255804944E-08, 9.131154366003891E-08, 1.3573612052494545E-06, 4.868330299365476E-07, -3.880542481408611E-05, -0.00011838986465673486, 0.0009279621394748759, 0.008961105773732022, 0.031464453915862785, 0.04426764808753663,
            4.4512365409729E-11, -1.1484124801205953E-10, -8.79913126123983E-10, -1.9721742350782622E-09, 1.9924895398350825E-08, 1.4543699769660198E-07, 1.823978926552112E-08, -4.536370507618275E-06, -2.168806811540275E-05, 4.549606215096686E-05, 0.001043523807609425, 0.0058374528996419355, 0.016611210710425456, 0.020756008367065752,
            -6.551332211514888E-12, -5.834686988593964E-11, 1.5485631791878596E-10, 1.9537340636237086E-09, 9.262543816918638E-09, -1.4135620764823924E-08, -4.302493821349935E-07, -2.3235610790613807E-06, 4.038061280815222E-07, 9.278376799779472E-05, 0.0007296488759777441, 0.003131624528222347, 0.007802823302206642, 0.009001480726379105}
        Array.Copy(bk0, modGlodek.SC_Bk0, 112)
        Dim ck0() As Double = {
            5.7335935318192204E-11, -1.1895729695501058E-10, 8.22935725847506E-10, 1.6338593948638778E-09, 1.3475354497957634E-08, 7.422648621536659E-08, 4.290841388982309E-07, 2.390032254735292E-06, 1.2533486474538536E-05, 5.9693356741953645E-05, 0.0002477507068698762, 0.0008510670312966218, 0.0022500105115671786, 0.004044613445452155, 0.0036910983340425942,
            3.5670312892917672E-12, -3.246971664632345E-12, 7.073749238087472E-11, 2.9576359001631214E-10, 2.277393380132475E-09, 1.517571147268503E-08, 9.946234449300114E-08, 6.144876363301145E-07, 3.4869531717426593E-06, 1.7615836647941417E-05, 7.637353603748291E-05, 0.0002709857187120896, 0.0007339904738178881, 0.0013439197177355085, 0.0012439943280131232,
            3.629899414071257E-13, 1.0111275967812259E-13, 1.017497228836676E-11, 6.151304388731683E-11, 5.023618313582228E-10, 3.749880327904712E-09, 2.668943525114013E-08, 1.7591900154131126E-07, 1.0486448295185829E-06, 5.498645846853329E-06, 2.4521456351722976E-05, 8.890094225914595E-05, 0.0002448394771406829, 0.00045418248688489695, 0.0004247957418692318,
            5.241303496298246E-14, 7.513318237637415E-14, 2.000186629857214E-12, 1.4889205322758663E-11, 1.2946477222887338E-10, 1.0391647738129992E-09, 7.80911696092733E-09, 5.369422407061145E-08, 3.3063914792065803E-07, 1.7776972424663968E-06, 8.083314809842808E-06, 2.9755556304449042E-05, 8.294592834922063E-05, 0.00015536921180500112, 0.0001464707052228154,
            9.746346020573478E-15, 2.4131829440748814E-14, 4.76401159819482E-13, 4.020367710369894E-12, 3.67262493413017E-11, 3.093903270626903E-10, 2.4122847414899643E-09, 1.7071884526417442E-08, 1.075223895384458E-07, 5.884419004153816E-07, 2.7136083303219666E-06, 1.0102477728604474E-05, 2.842049072153257E-05, 5.363701637945194E-05, 5.0881312956459246E-05,
            2.1719778101370124E-15, 7.280588160792871E-15, 1.2800404080855998E-13, 1.1697318122647533E-12, 1.1083238991970911E-11, 9.653671009936294E-11, 7.724255100794011E-10, 5.579836638234635E-09, 3.572134529327149E-08, 1.9806931547256715E-07, 9.231296465531169E-07, 3.466625859086114E-06, 9.822469830775117E-06, 1.8648773453825585E-05, 1.778006231616765E-05,
            5.4986119116097E-16, 2.2273190437470533E-15, 3.7181916154010187E-14, 3.5820643099145563E-13, 3.4865934130438195E-12, 3.110164394171717E-11, 2.535823505493765E-10, 1.8597629804248553E-09, 1.2052654738759997E-08, 6.75014173513076E-08, 3.1720052198652894E-07, 1.1993651363602995E-06, 3.4179130317623363E-06, 6.520860674580886E-06, 6.243020547653677E-06,
            1.5218976213513609E-16, 6.987980705704301E-16, 1.1378778074154404E-14, 1.136974702218183E-13, 1.1291137637684134E-12, 1.0250760192497841E-11, 8.476528583407575E-11, 6.288662783986872E-10, 4.1142865596648775E-09, 2.3223773435665107E-08, 1.0985095234165984E-07, 4.176626095182037E-07, 1.1958609263543793E-06, 2.290757464767188E-06, 2.2008253973114916E-06,
            4.484581269760479E-17, 2.244942068705262E-16, 3.610419750506794E-15, 3.703188626910297E-14, 3.7341469528250284E-13, 3.4355957001294045E-12, 2.8719942202323916E-11, 2.1499646860730066E-10, 1.4171810842994523E-09, 8.050111877296457E-09, 3.828188910632919E-08, 1.462167345843199E-07, 4.20298686964111E-07, 8.078588412202347E-07, 7.784543861420496E-07}
        Array.Copy(ck0, modGlodek.SC_Ck0, 135)
        Dim dk0() As Double = {
            -7.97205962444586E-14, 1.95432348695539E-12, -4.723071187758222E-11, 1.400177322190647E-09, -5.486455300080503E-08, 3.160198425011069E-06, -0.0003370878320409023, 0.1618021593796416,
            -5.258497048136568E-14, 1.7724976158451416E-12, -4.667181661522984E-11, 1.3991643239352828E-09, -5.486339865967877E-08, 3.1601976086935028E-06, -0.000337087831712741, 0.16180215937958423,
            -3.613047342455245E-14, 1.5465360274866022E-12, -4.531960184981954E-11, 1.3945946899935768E-09, -5.485398810589868E-08, 3.160185812833195E-06, -0.00033708782339181363, 0.16180215937704,
            -2.563767145314365E-14, 1.3287346287827769E-12, -4.3367769463627185E-11, 1.38480589714612E-09, -5.482432010374087E-08, 3.1601314848546176E-06, -0.00033708776775280807, 0.16180215935246514,
            -1.925176136817088E-14, 1.1531636461989928E-12, -4.1292024120299415E-11, 1.3711254145504992E-09, -5.477003769844165E-08, 3.1600018153313277E-06, -0.0003370875950912634, 0.16180215925360972}
        Array.Copy(dk0, modGlodek.SC_Dk0, 40)
    End Sub


    ''' <summary>
    ''' Same scheme as SC_Besk0, for K1. Below 0.8: a series with a 1/x and an x*ln(x) part. Up to
    ''' 5.5: 15-coefficient steps in x - 3/x, times 3/x. Up to 12.5: steps in x from 5. Above: the
    ''' 60/x form with sqrt(60/x)*exp(-x).
    ''' </summary>
    Function SC_Besk1(ByRef xk1 As Double) As Double
        Dim ck1 As Double
        Dim bk1 As Double
        Dim tk1 As Double
        Dim inate As Integer
        If xk1 < 0.8 Then
            ck1 = xk1 ^ 2
            tk1 = (((((((modGlodek.SC_Ak1(0) * ck1 + modGlodek.SC_Ak1(1)) * ck1 + modGlodek.SC_Ak1(2)) * ck1 + modGlodek.SC_Ak1(3)) * ck1 + modGlodek.SC_Ak1(4)) * ck1 + modGlodek.SC_Ak1(5)) * ck1 + modGlodek.SC_Ak1(6)) * ck1 + modGlodek.SC_Ak1(7)) * xk1
            ' The result is the second polynomial divided by x plus the first times ln(x), so x
            ' must be positive.
            tk1 = (((((((modGlodek.SC_Ak1(8) * ck1 + modGlodek.SC_Ak1(9)) * ck1 + modGlodek.SC_Ak1(10)) * ck1 + modGlodek.SC_Ak1(11)) * ck1 + modGlodek.SC_Ak1(12)) * ck1 + modGlodek.SC_Ak1(13)) * ck1 + modGlodek.SC_Ak1(14)) * ck1 + modGlodek.SC_Ak1(15)) / xk1 + tk1 * Math.Log(xk1)
        ElseIf xk1 < 5.5 Then
            ' Example: x = 1.5 gives 3/x = 2, x - 3/x = -0.5, inate Int(2.5) = 2, a local variable
            ' of 0.5 and offset 30. The whole range uses steps 0 to 7 of the 120 entries.
            bk1 = 3 / xk1
            ck1 = xk1 - bk1
            inate = CInt(Int(ck1 + 3))
            ck1 = inate - 2 - ck1
            inate = inate * 15
            tk1 = ((((((((((((((modGlodek.SC_Bk1(inate) * ck1 + modGlodek.SC_Bk1(inate + 1)) * ck1 + modGlodek.SC_Bk1(inate + 2)) * ck1 + modGlodek.SC_Bk1(inate + 3)) * ck1 + modGlodek.SC_Bk1(inate + 4)) * ck1 + modGlodek.SC_Bk1(inate + 5)) * ck1 + modGlodek.SC_Bk1(inate + 6)) * ck1 + modGlodek.SC_Bk1(inate + 7)) * ck1 + modGlodek.SC_Bk1(inate + 8)) * ck1 + modGlodek.SC_Bk1(inate + 9)) * ck1 + modGlodek.SC_Bk1(inate + 10)) * ck1 + modGlodek.SC_Bk1(inate + 11)) * ck1 + modGlodek.SC_Bk1(inate + 12)) * ck1 + modGlodek.SC_Bk1(inate + 13)) * ck1 + modGlodek.SC_Bk1(inate + 14)) * bk1
        ElseIf xk1 < 12.5 Then
            ' Example: x = 7.2 gives inate 7, a local variable of 0.8 and offset 30. Steps 5 to 12
            ' use offsets 0 to 105.
            inate = CInt(Int(xk1))
            ck1 = inate + 1 - xk1
            inate = 15 * (inate - 5)
            tk1 = (((((((((((((modGlodek.SC_Ck1(inate) * ck1 + modGlodek.SC_Ck1(inate + 1)) * ck1 + modGlodek.SC_Ck1(inate + 2)) * ck1 + modGlodek.SC_Ck1(inate + 3)) * ck1 + modGlodek.SC_Ck1(inate + 4)) * ck1 + modGlodek.SC_Ck1(inate + 5)) * ck1 + modGlodek.SC_Ck1(inate + 6)) * ck1 + modGlodek.SC_Ck1(inate + 7)) * ck1 + modGlodek.SC_Ck1(inate + 8)) * ck1 + modGlodek.SC_Ck1(inate + 9)) * ck1 + modGlodek.SC_Ck1(inate + 10)) * ck1 + modGlodek.SC_Ck1(inate + 11)) * ck1 + modGlodek.SC_Ck1(inate + 12)) * ck1 + modGlodek.SC_Ck1(inate + 13)) * ck1 + modGlodek.SC_Ck1(inate + 14)
        Else
            ' As in SC_Besk0, 60/x stays under 4.8 here, so offsets run 0 to 32 of the 40 entries.
            ck1 = 60 / xk1
            inate = CInt(8 * Int(ck1))
            tk1 = (((((((modGlodek.SC_Dk1(inate) * ck1 + modGlodek.SC_Dk1(inate + 1)) * ck1 + modGlodek.SC_Dk1(inate + 2)) * ck1 + modGlodek.SC_Dk1(inate + 3)) * ck1 + modGlodek.SC_Dk1(inate + 4)) * ck1 + modGlodek.SC_Dk1(inate + 5)) * ck1 + modGlodek.SC_Dk1(inate + 6)) * ck1 + modGlodek.SC_Dk1(inate + 7)) * Math.Sqrt(ck1) * Math.Exp(-xk1)
        End If
        SC_Besk1 = tk1
    End Function

    ''' <summary>
    ''' Fills SC_Ak1, SC_Bk1, SC_Ck1 and SC_Dk1 for SC_Besk1, range by range, highest power first.
    ''' </summary>
    Sub SC_Besselk1()
        ' Ak1: I1(x)/x, then x*K1 - x*I1*ln(x), both in x^2. Bk1: K1(x)*x/3 on each unit step of
        ' x - 3/x. Ck1: K1 on each unit step of x from 5 to 12. Dk1: K1(x)*exp(x)*sqrt(x/60) in
        ' 60/x. The last three interpolate at Chebyshev nodes of each step.
        Dim ak1() As Double = {
            1.5017547184527747E-13, 3.363930569334215E-11, 5.651403356481481E-09, 6.781684027777778E-07, 5.425347222222222E-05, 0.0026041666666666665, 0.0625, 0.5,
            -8.871896219293853E-11, -1.4030163700386776E-08, -1.5592887702038207E-06, -0.00011253607036630566, -0.004642182766471561, -0.08537071972865078, -0.3079657578292062, 1.0}
        ' SC_Ak1 must hold 16 entries; the copy targets below need 120, 120 and 40.
        Array.Copy(ak1, modGlodek.SC_Ak1, 16)
        Dim bk1() As Double = {
            -9.36974468950238E-12, 3.1057473281944004E-11, 4.208351296286544E-10, -4.165057847962061E-09, 1.4484755091292147E-08, 1.1659573255042801E-08, -3.502391410984013E-07, 1.4404275948125582E-06, 5.358157372312669E-07, -3.524975405704557E-05, 0.00017150324075861662, -4.1276362611411054E-05, -0.004694311097963653, 0.035085369853392355, 0.2006357433990782,
            3.3821017212990935E-11, 7.280130714638342E-11, -2.9265561369958004E-09, 1.4598718105876852E-08, -6.622671818493402E-09, -1.9990401833289949E-07, 5.918543277104597E-07, 1.956289674841234E-06, -1.581436691418487E-05, 7.679168380020083E-06, 0.0002835467894722054, -0.00102179326694105, -0.0032205661865210367, 0.04349749484235464, 0.1611028430231509,
            -2.099069682707671E-10, 7.99022142442202E-10, 3.787484695955379E-09, -2.3052950781747044E-08, -2.3930944393679066E-08, 3.191683449908587E-07, 3.2638547777624964E-07, -5.3166938766519186E-06, -3.110954076244776E-06, 9.257590727934256E-05, 7.506370514136231E-07, -0.0017416491592595832, 0.001213856033517049, 0.04587968714465965, 0.11566544716132847,
            3.1712157557588606E-10, -2.005033539623383E-09, 8.97937008184008E-10, 1.1590672419520433E-08, 4.361489231696542E-08, -1.5063150103535495E-07, -1.010142997887391E-06, 7.700078321317206E-07, 1.9580577697576075E-05, 1.9358461313322835E-05, -0.0003393233993416597, -0.0009341667358494647, 0.005580008045591527, 0.03866868306247718, 0.072651643500517,
            -1.1572362742118921E-10, 8.239329284790941E-10, -5.059204249342637E-10, -1.4859550463570442E-09, -2.7116258682208037E-08, -4.219794610548534E-08, 3.7252706410870795E-07, 2.4374713054302486E-06, 1.4141937550065178E-06, -4.876638893447629E-05, -0.00021681387248575118, 0.00029325729929730715, 0.006408753450482694, 0.026054628289709454, 0.040156431128194184,
            2.551756011679811E-11, -1.3528780016922508E-10, -8.304617597936619E-11, -9.78075167487458E-10, 3.466688581335768E-09, 3.97602227402548E-08, 1.590293003305069E-07, -1.4919450603459176E-07, -5.377968473208122E-06, -2.7513862301136537E-05, -9.788008971936082E-06, 0.000707876689645115, 0.004696819986234541, 0.01474574018166332, 0.020048622219583454,
            -3.487961868507553E-12, 1.554209867266628E-12, 8.410434012226495E-12, 3.3477417619706813E-10, 2.0223377899838044E-09, 5.313032566332296E-09, -3.079944767236411E-08, -4.445540317881447E-07, -2.4293274771056278E-06, -3.2129079312447818E-06, 5.922540368273158E-05, 0.0005682296257678424, 0.002715244651640667, 0.007407587369184884, 0.009304445081573926,
            -2.7580980949057047E-13, 3.1915173302093426E-12, 9.436622877397945E-12, 6.789357386959701E-11, 3.490084613960295E-11, -2.5785655422223623E-09, -2.8310196475478725E-08, -1.6384132072978126E-07, -3.252166307805874E-07, 4.038138875237215E-06, 5.191760697814278E-05, 0.00033420027947469636, 0.001369955062311825, 0.003440561914834227, 0.004104291910666576}
        Array.Copy(bk1, modGlodek.SC_Bk1, 120)
        Dim ck1() As Double = {
            8.923971495078401E-12, -1.2341821794462691E-11, 1.523419648355962E-10, 4.898180593495301E-10, 3.6884694881887708E-09, 2.2409958758833326E-08, 1.3679655999290022E-07, 7.95608319518748E-07, 4.301440288981447E-06, 2.09217135252141E-05, 8.807918399183468E-05, 0.0003054941440856153, 0.0008129571561393704, 0.0014679809476357067, 0.001343919717735509,
            7.591207587353064E-13, -2.1862002278839816E-13, 1.7880916637095477E-11, 9.1510289301968E-11, 7.137338932308547E-10, 4.992568357826021E-09, 3.3767290707983754E-08, 2.1350775547651955E-07, 1.2314353054047276E-06, 6.291868505917635E-06, 2.7493229298708387E-05, 9.808582540137494E-05, 0.00026670282677770425, 0.0004896789542813599, 0.00045418248688489695,
            9.408172375238548E-14, 7.66310547704842E-14, 3.031425920992415E-12, 2.020674141367071E-11, 1.683854622100432E-10, 1.2907914754089969E-09, 9.35476535106829E-09, 6.247197503157012E-08, 3.758598539685397E-07, 1.983834828861824E-06, 8.888486220360923E-06, 3.233325923868328E-05, 8.926666891338038E-05, 0.00016589185669844053, 0.00015536921180500115,
            1.5413130173733458E-14, 2.876086265655668E-14, 6.505151440992936E-13, 5.094471030500374E-12, 4.497924238098852E-11, 3.666297493715221E-10, 2.7848875914497028E-09, 1.9298120175086267E-08, 1.1950323858691474E-07, 6.45134327587802E-07, 2.9422095033974573E-06, 1.0854433321174644E-05, 3.0307433185818897E-05, 5.684098144306502E-05, 5.363701637945195E-05,
            3.105811138936476E-15, 8.703826669820603E-15, 1.6254229720561577E-13, 1.4105638881276742E-12, 1.3019359847900709E-11, 1.1070474268325239E-10, 8.689059927470354E-10, 6.179372236128142E-09, 3.9058865938468426E-08, 2.1432806981172215E-07, 9.903465776297052E-07, 3.692518586189576E-06, 1.039987757725945E-05, 1.964493966155021E-05, 1.8648773453825585E-05,
            7.279288732547468E-16, 2.6104579577968336E-15, 4.48727577887913E-14, 4.1675881648869657E-13, 3.975991391661755E-12, 3.483599174974857E-11, 2.799325332169539E-10, 2.0286513313151886E-09, 1.3018343086087101E-08, 7.23159279751967E-08, 3.375070868192172E-07, 1.2688020879407373E-06, 3.5980954090811585E-06, 6.835826063524667E-06, 6.520860674580886E-06,
            1.901767763641472E-16, 8.0134862663764E-16, 1.324384653513787E-14, 1.2885552370661944E-13, 1.2600087145604333E-12, 1.1283310321963574E-11, 9.226147929579817E-11, 6.781203325039548E-10, 4.402064530226372E-09, 2.4685719238346442E-08, 1.1611886719472552E-07, 4.394038093652318E-07, 1.2529878285546791E-06, 2.391721852708757E-06, 2.290757464767188E-06,
            5.368747365938665E-17, 2.525464419652378E-16, 4.092833104822634E-15, 4.115366968604038E-14, 4.099873413792044E-13, 3.7319363409754275E-12, 3.092167119438944E-11, 2.2975898559366718E-10, 1.5049754445193547E-09, 8.503086471990261E-09, 4.025055939111701E-08, 1.531275564249189E-07, 4.386502037529789E-07, 8.405973739282215E-07, 8.078588412202347E-07}
        Array.Copy(ck1, modGlodek.SC_Ck1, 120)
        Dim dk1() As Double = {
            9.235235903638568E-14, -2.3110663523385657E-12, 5.772861769958869E-11, -1.8002297497437961E-09, 7.681037498832678E-08, -5.266997375215674E-06, 0.00101126349612274, 0.1618021593796416,
            6.137105609344208E-14, -2.103343980670441E-12, 5.708976076110918E-11, -1.7990712749750126E-09, 7.680905438678782E-08, -5.266996441063711E-06, 0.0010112634957471303, 0.1618021593797073,
            4.2452436942990336E-14, -1.8434733050022543E-12, 5.553420737838305E-11, -1.7938131236599215E-09, 7.679822328430691E-08, -5.266982861539015E-06, 0.0010112634861660426, 0.16180215938263734,
            3.0311375670872523E-14, -1.5914171094525932E-12, 5.3275028064008504E-11, -1.7824810886011711E-09, 7.676387255105295E-08, -5.266919948906013E-06, 0.001011263421725769, 0.16180215941110354,
            2.2880848417715678E-14, -1.3871067147529193E-12, 5.0859273423635865E-11, -1.7665582273608223E-09, 7.670068676175157E-08, -5.266768997080332E-06, 0.0010112632207075192, 0.1618021595262045}
        Array.Copy(dk1, modGlodek.SC_Dk1, 40)
    End Sub

    ''' <summary>
    ''' Resets the surface parameters before a problem is read. Only shape corrections 1 to 7 go
    ''' back to 1, and mYfact is 0 until newx sets it.
    ''' </summary>
    Sub inite()

        Array.Clear(modGlodek.SC_Solcon, 0, modGlodek.SC_Solcon.Length)
        Array.Clear(modGlodek.SC_Ssa, 0, modGlodek.SC_Ssa.Length)
        Array.Clear(modGlodek.SC_Cap1, 0, modGlodek.SC_Cap1.Length)
        Array.Clear(modGlodek.SC_Cap2, 0, modGlodek.SC_Cap2.Length)
        For i As Integer = 1 To 7
            mShapecorr(i) = 1
        Next

        mYfact = 0
        mYfactkoll = False

    End Sub


    ''' <summary>
    ''' Computes ln(u + sqrt(u^2 + 1)). SC_adsorb1 calls it for mPsip only when Xmu is positive,
    ''' since u divides by 2*Xmu.
    ''' </summary>
    Function arcsinh(ByRef U5 As Double) As Double
        arcsinh = Math.Log(U5 + Math.Sqrt((U5 ^ 2) + 1))
    End Function

    ''' <summary>
    ''' Moves the Gk of the Idy 330 species to reduce Diff, and moves every other species' Gk by the
    ''' same step scaled by their a entries for that component. The first call of an attempt
    ''' (chargepass n) takes a fixed step. Later calls try a secant step from the last two Gk values
    ''' and charge differences, kept in Static g and diffnegative, and fall back to the fixed step
    ''' when it is too large.
    ''' </summary>
    Sub chargeoptimize(ByRef chargepass As String, ByRef citer As Integer, ByRef nc As Integer, ByRef notries As Integer, ByRef tryagain As Boolean)

        Dim anions As Double
        Dim cations As Double
        Dim ssm As Single
        Dim sm As Single

        Dim df As Double
        Dim jf As Double
        Dim pb As Double
        Dim secantstep As Double
        Dim g1 As Double
        Static diffnegative As Double
        Static g As Double
        Dim gis As Double
        Dim ichrg As Integer
        Dim pa As Double

        ' Iter and ij rise together in solve, and only this method resets ij, so they match on the
        ' first call of an attempt. That call drops the stored g.
        If modGlodek.Iter = citer Then
            g = 0
            g1 = 0
        End If
        df = modGlodek.Diff


        If chargepass = "y" Then
            jf = diffnegative
            anions = modGlodek.Anionsum
            cations = modGlodek.Cationsum
            diffnegative = anions - cations
        Else
            diffnegative = modGlodek.Anionsum - modGlodek.Cationsum
        End If

        ' Step limits are 0.1 when Nn(3), Nn(4) or Nn(5) has entries and 1 otherwise. An Idom 5
        ' aqueous run with at most two Nn(3) entries and none in Nn(4) or Nn(5) uses 0.4.
        If modGlodek.Nn(3) + modGlodek.Nn(4) + modGlodek.Nn(5) > 0 Then
            ssm = 0.1
            sm = 0.1
        Else
            ssm = 1.0#
            sm = 1.0#
        End If
        If modGlodek.Nn(3) <= 2 And modGlodek.Nn(4) + modGlodek.Nn(5) = 0 And modGlodek.Idom = 5 And modGlodek.SHM_Mode = "Aqueous" Then
            ssm = 0.4
            sm = 0.4
        End If

        For i As Integer = 1 To nc
            If modGlodek.Idy(i) = 330 Then
                If chargepass = "y" Then
                    g1 = g
                    g = modGlodek.Gk(i)

                    ' Secant step toward zero difference. Example: g1 -7, g -7.1, previous
                    ' difference 2e-4 and current -1e-4 give gis = -7.1 + 0.1/3 = -7.0667, a step
                    ' of 0.033 that is under 0.1 and so accepted. Between Iter 200 and 300, a step
                    ' under 1 is also taken, and secantstep is set to sm so no fixed step follows.
                    gis = g - (g - g1) * diffnegative / (diffnegative - jf)
                    pb = gis - g

                    secantstep = pb
                    If Math.Abs(pb) < sm Then
                        modGlodek.Gk(i) = gis
                    ElseIf Math.Abs(pb) < 1.0# And (modGlodek.Iter > 200 And modGlodek.Iter < 300) Then
                        modGlodek.Gk(i) = gis
                        secantstep = sm
                    End If
                End If

                ' Fixed step: the code ends with pb = -ssm when cations exceed anions and +ssm
                ' otherwise.
                If chargepass <> "y" Or Math.Abs(secantstep) > sm Then
                    g = modGlodek.Gk(i)
                    If modGlodek.Cationsum > modGlodek.Anionsum Then
                        pb = -modGlodek.Diff / 3.0#
                        If pb < -ssm Then pb = -ssm
                        pb = -ssm
                    Else
                        pb = modGlodek.Diff / 3.0#
                        If pb > ssm Then pb = ssm
                        pb = ssm

                    End If

                    modGlodek.Gk(i) = g + pb
                End If
                ' Gk1 moves by the same pb, and Gc and C are taken straight from Gk. This is why
                ' solve skips the mass-action update for this species once charge optimisation
                ' runs.
                modGlodek.Gk1(i) = modGlodek.Gk1(i) + pb
                modGlodek.Gc(i) = modGlodek.Gk(i)
                ' A Gc above 200 stops the method here with Converged n. tryagain asks solve to
                ' restart only under 4 tries with Idom above 1.
                If modGlodek.Gc(i) > 200 Then
                    If notries < 4 And modGlodek.Idom > 1 Then
                        tryagain = True
                    End If
                    modGlodek.Converged = "n"
                    Exit Sub
                End If
                modGlodek.C(i) = 10 ^ modGlodek.Gc(i)

                ' The component with id 330 gets Gx = Gk1 and X = 10^Gx, and Systemph is minus
                ' Gk1. Example: Gk1 -7.25 gives Systemph 7.25.
                iadxx(330)
                modGlodek.Gx(Iadx) = modGlodek.Gk1(i)
                modGlodek.X(Iadx) = 10 ^ modGlodek.Gx(Iadx)

                modGlodek.Systemph = -modGlodek.Gk1(i)

            End If
        Next i
        ' citer is solve's ij, passed ByRef. Zeroing it resets the count that gates Idom 6 calls
        ' and several damping choices in newx.
        citer = 0
        ' ichrg is the index of the Idy 330 entry in the range from Nn(1)+Nn(2) to the end of the
        ' Nn(3) block.
        For y As Integer = modGlodek.Nn(1) + modGlodek.Nn(2) To (modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3))
            If modGlodek.Idy(y) = 330 Then
                ichrg = y
            End If
        Next
        For j As Integer = 1 To nc
            If modGlodek.Idy(j) <> 330 Then

                ' Each other species shifts by a(j)/a(ichrg) times pb, taken in the column of the
                ' 330 component. Example: a(j) 2 with a(ichrg) 1 moves Gk(j) by 2*pb.
                pa = modGlodek.a(j, Iadx) * pb / modGlodek.a(ichrg, Iadx)
                modGlodek.Gk(j) += pa
                modGlodek.Gk1(j) += pa
            End If
        Next j

        ' solve ReDims my before it is used again.
        my = Nothing
        chargepass = "y"
        modGlodek.Chargeoptimized = True

    End Sub


    ''' <summary>
    ''' Returns through v the value solve uses for a diffuse-layer species before adding its a*Gx
    ''' terms; outside the Idom 6 path it also stores that value in mGka. lgamh is the Gamma of the
    ''' species named H+1 times the charge of the species at DL_Origplace(i). It stays 0 when no
    ''' species has that name.
    ''' </summary>
    Sub DL_GainesThomasK(ByRef i As Integer, ByRef v As Double, ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
        Dim k As Integer
        Dim lgamh As Double

        For k = 1 To modGlodek.Nn(1) + modGlodek.Nn(2)
            If modGlodek.Namn(k) = "H+1" Then
                lgamh = modGlodek.Gamma(k)
            End If

        Next
        lgamh = lgamh * modGlodek.Spcz(modGlodek.DL_Origplace(i))
        Dim j As Integer
        ' Idom 6 path for names starting (6) to (11). The surface number is read from the name,
        ' and v is Gk minus the original species' Gamma plus lgamh; a name ending (s) also adds
        ' log10(Maxgk). With positive ionic strength and a water ratio already set by
        ' Iso_CorrectlogK, the ratio is refreshed and (charge - 1)*log10 of it is added.
        If (Left(modGlodek.Namn(i), 3) = "(6)" Or Left(modGlodek.Namn(i), 3) = "(7)" Or Left(modGlodek.Namn(i), 3) = "(8)" Or Left(modGlodek.Namn(i), 3) = "(9)" Or Left(modGlodek.Namn(i), 4) = "(10)" Or Left(modGlodek.Namn(i), 4) = "(11)") And modGlodek.Idom = 6 Then
            j = CInt(Mid(modGlodek.Namn(i), 2, 1))
            If Left(modGlodek.Namn(i), 4) = "(10)" Or Left(modGlodek.Namn(i), 4) = "(11)" Then j = CInt(Mid(modGlodek.Namn(i), 2, 2))
            v = modGlodek.Gk(i) - modGlodek.Gamma(modGlodek.DL_Origplace(i)) + lgamh
            If Right(modGlodek.Namn(i), 3) = "(s)" Then v += Log10(modGlodek.Maxgk(i))
            If modGlodek.Xmu > 0 Then
                If mWaterratio(j) <> 0 Then
                    Dim cf As Double
                    If modGlodek.NICA_fvd(j) > 0 Then
                        cf = Log10(modGlodek.NICA_fvd(j))
                    Else
                        ' Example: with no NICA_fvd, NICA_b 0.5 and Xmu 0.01 give cf = 0.5*(1 + 2)
                        ' - 1 = 0.5. SC_Solcon 100 then gives a ratio of 1/(3.162*0.1) = 3.162,
                        ' and a charge of 2 adds 0.5 to v.
                        cf = modGlodek.NICA_b(j) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If

                    mWaterratio(j) = 1 / ((10 ^ cf) * (modGlodek.SC_Solcon(j) * 0.001))
                    v += (modGlodek.Spcz(modGlodek.DL_Origplace(i)) - 1) * Log10(mWaterratio(j))
                End If
            End If
            Exit Sub
        End If

        ' For other diffuse species, the surface is the digit after the first character of the
        ' name. With no counterion charge on that surface, or Xmu exactly 4, the value is 0.
        j = Val(Mid(modGlodek.Namn(i), 2, 1))
        If sumposcharge(j) = 0.0# And sumnegcharge(j) = 0.0# Or modGlodek.Xmu = 4 Then
            mGka(i) = 0.0#
            v = mGka(i)
            Exit Sub
        End If
        ' A positive original species uses the negative counterion sum: v = Gk + log10(1/za) - (za
        ' - 1)*log10(sumneg) + za*log10(Maxgk). Example: za 2, sumneg 1e-3, Maxgk 0.5 and Gk 1
        ' give 1 - 0.301 + 3 - 0.602 = 3.097. Results under 1e-10 in size become 0.
        If modGlodek.Spcz(modGlodek.DL_Origplace(i)) > 0.0# Then
            Dim za As Single = Math.Abs(modGlodek.Spcz(i))
            If za = 0 Then za = Math.Abs(modGlodek.Spcz(modGlodek.DL_Origplace(i)))
            If sumnegcharge(j) <= 0.0# Then
                mGka(i) = 0.0#
            Else
                Dim uo3 As Double = Log10(1 / za)
                Dim uo4 As Double = uo3 - Log10(sumnegcharge(j) ^ (za - 1))
                Dim uo5 As Double = za * Log10(modGlodek.Maxgk(i))
                mGka(i) = modGlodek.Gk(i) + uo4 + uo5
                If Math.Abs(mGka(i)) < 10 ^ -10 Then
                    mGka(i) = 0
                End If
            End If
            v = mGka(i)
            Exit Sub
        End If
        ' A negative original species mirrors this with the positive sum, and gets 0 when that sum
        ' is 0.
        If modGlodek.Spcz(modGlodek.DL_Origplace(i)) < 0.0# Then
            Dim za As Single = Math.Abs(modGlodek.Spcz(i))
            If sumposcharge(j) = 0.0# Then
                mGka(i) = 0.0#
            Else
                Dim uo0 As Double = Log10(1 / za)
                Dim uo1 As Double = uo0 - Log10(sumposcharge(j) ^ (za - 1))
                Dim uo2 As Double = za * Log10(modGlodek.Maxgk(i))
                mGka(i) = modGlodek.Gk(i) + uo1 + uo2
                If Math.Abs(mGka(i)) < 10 ^ -10 Then
                    mGka(i) = 0
                End If
            End If
            v = mGka(i)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns through v the isotherm term that solve adds a*Gx terms to: log10(r), minus the logs
    ''' of the species' own activity factors, plus Gk - Gk_Orig. r is the sorbed amount the chosen
    ''' model predicts from the activities of all species sharing the site. It therefore depends on
    ''' C and Gamma of those species being current.
    ''' </summary>
    Sub Iso_CorrectlogK(ByRef i As Integer, ByRef nc As Integer, ByRef v As Double, ByRef gkorig() As Double)
        Dim atotarray(8) As Double
        Dim unitconv_iso As Double
        Dim loop_iso As Integer
        Dim iso As Integer
        Dim r1 As Double
        Dim r As Double
        Dim t As Double
        Dim U6 As Double
        Dim qrz As Double
        Dim i3 As Double
        Dim k0 As Double
        Dim m1 As Double
        Dim yfac As Double
        Dim cfree As Double
        Dim sact As Double
        Dim cdiff As Double
        Dim wratio As Double
        Dim unit As Double
        Dim valt As Single
        Dim pnica As Single
        Dim mref As Single
        Dim j0 As Double
        Dim Aiso1 As Integer
        Dim Aisoptr As Integer
        Dim atotcond As Integer
        Dim atotcond2 As Integer
        Dim atotcond3 As Integer
        Dim atotcond4 As Integer
        Dim chgt As Integer
        Dim aquind As Integer
        Dim mm As Integer
        Dim i1 As Double
        Dim aiso2 As Integer
        unitconv_iso = 1
        ' And binds before Or, so Total dissolved always enters and Activity enters only outside
        ' Idom 6. Gk is rebuilt from gkorig with the unit ratio: Freundlich types add
        ' Expm*log10(ratio), Linear Kd and Langmuir add log10(ratio), and the element unit factor
        ' follows. Example: ratio 2 with Expm 0.8 adds 0.241. These simple models return v = Gk at
        ' once.
        If modGlodek.Isooption = "Total dissolved" Or modGlodek.Isooption = "Activity" And modGlodek.Idom <> 6 Then
            If modGlodek.Isooption = "Total dissolved" Then Iso_Total_Calcratio(modGlodek.Iso_id1(i), unitconv_iso)
            If modGlodek.Isomodeltype = "Freundlich" Or modGlodek.Isomodeltype = "Extended Freundlich" Or modGlodek.Isomodeltype = "Ext Freundlich, Sauvé" Then
                modGlodek.Gk(i) = gkorig(i) + Math.Log10(unitconv_iso ^ (modGlodek.Iso_Expm(i)))
            ElseIf modGlodek.Isomodeltype = "Linear Kd" Or modGlodek.Isomodeltype = "Langmuir" Then
                modGlodek.Gk(i) = gkorig(i) + Math.Log10(unitconv_iso)
            Else
                modGlodek.Gk(i) = gkorig(i)
            End If

            For loop_iso = 1 To modGlodek.Iso_elcount
                If modGlodek.Iso_id1(i) = modGlodek.Iso_elid(loop_iso) Then Aisoptr = loop_iso
            Next
            If Aisoptr > 0 Then modGlodek.Gk(i) = modGlodek.Gk(i) + Math.Log10(modGlodek.Iso_unitconv(Aisoptr)) ' none for NICA-Donnan (Idom 6) species without isotherm elements
            v = modGlodek.Gk(i)
            If modGlodek.Isomodeltype = "Linear Kd" Or modGlodek.Isomodeltype = "Freundlich" Or modGlodek.Isomodeltype = "Langmuir" Or modGlodek.Isomodeltype = "Extended Freundlich" Or modGlodek.Isomodeltype = "Ext Freundlich, Sauvé" Then Exit Sub
        End If

        qrz = 1.0#
        ' Langmuir-Freundlich. Aiso1 = Idy \ 10000 identifies the site (13115001 gives 1311), and
        ' valt is its T. i3 sums 10^logk times activity over the site's species in
        ' 13110000..13299999, and r = valt*(U6/i3)*i3^m/(1 + i3^m). Example: K*a of 3 and 1 give
        ' i3 4; with m 1 and valt 1e-3, the first species gets 1e-3*0.75*0.8 = 6e-4.
        If modGlodek.Isomodeltype = "Langmuir-Freundlich" Then
            Aiso1 = modGlodek.Idy(i) \ 10000
            i3 = 0
            iadxx(Aiso1)
            valt = modGlodek.T(Iadx)
            For loop_iso = 1 To nc
                If modGlodek.Idy(loop_iso) >= 13110000 And modGlodek.Idy(loop_iso) <= 13299999 Then
                    Aisoptr = modGlodek.Idy(loop_iso) \ 10000
                    iadyy(modGlodek.Iso_id1(loop_iso))
                    atotcond = Iady
                    If i = loop_iso Then aiso2 = Iady
                    If modGlodek.Iso_ncomp(loop_iso) = 2 Then
                        iadyy(modGlodek.Iso_id2(loop_iso))
                        atotcond2 = Iady
                        If i = loop_iso Then atotcond4 = Iady
                    End If
                    If Aiso1 = Aisoptr Then
                        If modGlodek.Iso_ncomp(loop_iso) = 1 Then
                            k0 = (modGlodek.C(atotcond) * unitconv_iso * 10 ^ modGlodek.Gamma(atotcond)) 'unitconv added as we are in concentration units, as are solcon and brutot
                        ElseIf modGlodek.Iso_ncomp(loop_iso) = 2 Then
                            ' Two-component species use the activity of the species with id
                            ' 2113300 or 3613300, chosen by their first component id. r is later
                            ' multiplied by 10^Gk_Orig of that species.
                            If modGlodek.Iso_id1(loop_iso) = 211 Then
                                Call iadyy(2113300)
                                atotcond3 = Iady
                            ElseIf modGlodek.Iso_id1(loop_iso) = 361 Then
                                Call iadyy(3613300)
                                atotcond3 = Iady
                            End If

                            k0 = (modGlodek.C(atotcond3) * unitconv_iso * 10 ^ modGlodek.Gamma(atotcond3)) ' multiply with concentration of the second species bound to the aquous one. Concentration of the first aquous one will be accounted for later due to another specie in the mass balance table.

                        End If
                        i3 += (10.0# ^ modGlodek.Iso_logk(loop_iso)) * k0
                    End If
                End If
            Next
            sact = modGlodek.C(aiso2) * 10 ^ modGlodek.Gamma(aiso2)
            t = sact
            If modGlodek.Iso_ncomp(i) = 2 Then
                If modGlodek.Iso_id1(i) = 211 Then
                    Call iadyy(2113300)
                    atotcond3 = Iady
                ElseIf modGlodek.Iso_id1(i) = 361 Then
                    Call iadyy(3613300)
                    atotcond3 = Iady
                End If
                t = modGlodek.C(atotcond3) * 10 ^ modGlodek.Gamma(atotcond3)
            End If
            U6 = (10.0# ^ modGlodek.Iso_logk(i)) * t * unitconv_iso
            r1 = (i3 ^ modGlodek.Iso_Expm(i))
            r = r1 / (1.0# + r1)
            r = valt * (U6 / i3) * r
            If modGlodek.Iso_ncomp(i) = 2 Then
                r *= 10.0# ^ modGlodek.Gk_Orig(atotcond3)
            End If
            ' The species index from this lookup is the one whose C is divided out at the end.
            iadyy(Aiso1)


        ElseIf modGlodek.Isomodeltype = "NICA" Or modGlodek.Idom = 6 Then
            ' NICA or Idom 6: each term of i3 is (10^logk*k0)^Expm, and this species' share is r =
            ' Expm/mref*valt*(r1/i3)*i3^p/(1 + i3^p). Example: Expm 1, mref 1, valt 2e-3, i3 4
            ' with r1 3 and p 0.5 give j0 2 and r = 2e-3*0.75*(2/3) = 1e-3. A site with no
            ' component index returns without setting v, so solve keeps its previous r.
            Aiso1 = modGlodek.Idy(i) \ 10000
            i3 = 0.0#
            If mm <> modGlodek.Iter Then
                Array.Clear(atotarray, 0, atotarray.Length)
                mm = modGlodek.Iter
            End If
            iadxx(Aiso1)
            If modGlodek.Iadx = 0 Then Exit Sub
            valt = modGlodek.T(modGlodek.Iadx)
            If Aiso1 = 1321 Then
                pnica = modGlodek.Iso_p(1)
            ElseIf Aiso1 = 1322 Then
                pnica = modGlodek.Iso_p(2)
            ElseIf Aiso1 = 1341 Then
                pnica = modGlodek.NICA_p1(6)
            ElseIf Aiso1 = 1342 Then
                pnica = modGlodek.NICA_p2(6)
            ElseIf Aiso1 = 1343 Then
                pnica = modGlodek.NICA_p1(7)
            ElseIf Aiso1 = 1344 Then
                pnica = modGlodek.NICA_p2(7)
            ElseIf Aiso1 = 1351 Then
                pnica = modGlodek.NICA_p1(8)
            ElseIf Aiso1 = 1352 Then
                pnica = modGlodek.NICA_p2(8)
            ElseIf Aiso1 = 1353 Then
                pnica = modGlodek.NICA_p1(9)
            ElseIf Aiso1 = 1354 Then
                pnica = modGlodek.NICA_p2(9)
            ElseIf Aiso1 = 1361 Then
                pnica = modGlodek.NICA_p1(10)
            ElseIf Aiso1 = 1362 Then
                pnica = modGlodek.NICA_p2(10)
            ElseIf Aiso1 = 1363 Then
                pnica = modGlodek.NICA_p1(11)
            ElseIf Aiso1 = 1364 Then
                pnica = modGlodek.NICA_p2(11)

            End If
            ' For Idom 6 with positive ionic strength, the water ratio of the site's surface is
            ' 1/(10^ab*SC_Solcon*0.001), where ab is log10(NICA_fvd) or NICA_b*(1 - log10(Xmu)) -
            ' 1. It is stored for DL_GainesThomasK and scales diffuse-layer concentrations below.
            If modGlodek.Idom = 6 And modGlodek.Xmu > 0 Then  ' Surface Complexation Limit to Specific Binding Ions.
                If Aiso1 = 1341 Or Aiso1 = 1342 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(6) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(6))
                    Else
                        ab = modGlodek.NICA_b(6) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(6) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(6) * 0.001))
                    wratio = mWaterratio(6)
                ElseIf Aiso1 = 1343 Or Aiso1 = 1344 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(7) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(7))
                    Else
                        ab = modGlodek.NICA_b(7) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(7) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(7) * 0.001))
                    wratio = mWaterratio(7)
                ElseIf Aiso1 = 1351 Or Aiso1 = 1352 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(8) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(8))
                    Else
                        ab = modGlodek.NICA_b(8) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(8) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(8) * 0.001))
                    wratio = mWaterratio(8)
                ElseIf Aiso1 = 1353 Or Aiso1 = 1354 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(9) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(9))
                    Else
                        ab = modGlodek.NICA_b(9) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(9) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(9) * 0.001))
                    wratio = mWaterratio(9)
                ElseIf Aiso1 = 1361 Or Aiso1 = 1362 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(10) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(10))
                    Else
                        ab = modGlodek.NICA_b(10) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(10) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(10) * 0.001))
                    wratio = mWaterratio(10)
                ElseIf Aiso1 = 1363 Or Aiso1 = 1364 Then
                    Dim ab As Double
                    If modGlodek.NICA_fvd(11) > 0 Then
                        ab = Log10(modGlodek.NICA_fvd(11))
                    Else
                        ab = modGlodek.NICA_b(11) * (1 - Log10(modGlodek.Xmu)) - 1
                    End If
                    mWaterratio(11) = 1 / ((10 ^ ab) * (modGlodek.SC_Solcon(11) * 0.001))
                    wratio = mWaterratio(11)
                End If
            End If

            iadyy(modGlodek.Iso_id1(i))
            aiso2 = Iady
            If modGlodek.Iso_ncomp(i) = 2 Then
                iadyy(modGlodek.Iso_id2(i))
                atotcond4 = Iady
            End If
            ' chgt maps site pairs 1341/1342 to surface 6, up to 1363/1364 to surface 11. It is
            ' passed to DL_diffuseplaces before DL_Diffuseplace and DL_Diffuseplace2 are read.
            If Aiso1 = 1341 Or Aiso1 = 1342 Then chgt = 6
            If Aiso1 = 1343 Or Aiso1 = 1344 Then chgt = 7
            If Aiso1 = 1351 Or Aiso1 = 1352 Then chgt = 8
            If Aiso1 = 1353 Or Aiso1 = 1354 Then chgt = 9
            If Aiso1 = 1361 Or Aiso1 = 1362 Then chgt = 10
            If Aiso1 = 1363 Or Aiso1 = 1364 Then chgt = 11
            DL_diffuseplaces(chgt)
            For loop_iso = 1 To nc
                If modGlodek.Idy(loop_iso) >= 13110000 And modGlodek.Idy(loop_iso) <= 13299999 Or modGlodek.Idy(loop_iso) >= 13410000 And modGlodek.Idy(loop_iso) <= 13649999 Then
                    aquind = modGlodek.Idy(loop_iso) \ 10000
                    iadyy(modGlodek.Iso_id1(loop_iso))
                    atotcond = Iady
                    If modGlodek.Iso_ncomp(loop_iso) = 2 Then
                        iadyy(modGlodek.Iso_id2(loop_iso))
                        atotcond2 = Iady
                    End If
                    If Aiso1 = aquind Then
                        If modGlodek.Iso_ncomp(loop_iso) = 1 Or modGlodek.Aqflag2(loop_iso) = 2 Then
                            ' Sites below 1341, and the first three iterations, use the bulk
                            ' activity C*unit ratio*10^Gamma. Later, Idom 6 sites use the
                            ' concentration at the diffuse-layer index (DL_Diffuseplace2 when the
                            ' state is Solid) times the water ratio. Aqflag2 = 2 species also
                            ' multiply by the activity of their second component.
                            If aquind < 1341 Or modGlodek.Iter < 3 Then
                                k0 = (modGlodek.C(atotcond) * unitconv_iso * 10 ^ modGlodek.Gamma(atotcond)) 'unitconv added as we are in concentration units, as are solcon and brutot
                            Else
                                If modGlodek.SHM_HFAstate(chgt) = "Solid" Then
                                    m1 = modGlodek.C(modGlodek.DL_Diffuseplace2(atotcond))
                                Else
                                    m1 = modGlodek.C(modGlodek.DL_Diffuseplace(atotcond))
                                End If
                                cfree = modGlodek.C(atotcond) * 10 ^ modGlodek.Gamma(atotcond)
                                k0 = m1 * wratio
                            End If
                            If modGlodek.Aqflag2(loop_iso) = 2 Then
                                yfac = modGlodek.C(atotcond4) * 10 ^ modGlodek.Gamma(atotcond4)
                            End If
                        ElseIf modGlodek.Iso_ncomp(loop_iso) = 2 Then
                            If modGlodek.Iso_id1(loop_iso) = 211 Then
                                Call iadyy(2113300)
                                atotcond3 = Iady
                            ElseIf modGlodek.Iso_id1(loop_iso) = 361 Then
                                Call iadyy(3613300)
                                atotcond3 = Iady
                            End If
                            If aquind < 1341 Or modGlodek.Iter < 3 Then
                                k0 = (modGlodek.C(atotcond3) * 10 ^ modGlodek.Gamma(atotcond3)) ' multiply with concentration of the second species bound to the aquous one. Concentration of the first aquous one will be accounted for later due to another specie in the mass balance table.
                            Else
                                If modGlodek.SHM_HFAstate(chgt) = "Solid" Then
                                    m1 = modGlodek.C(modGlodek.DL_Diffuseplace2(atotcond3))
                                Else
                                    m1 = modGlodek.C(modGlodek.DL_Diffuseplace(atotcond3))
                                End If
                                cfree = modGlodek.C(atotcond3) * 10 ^ modGlodek.Gamma(atotcond3)
                                k0 = m1 * wratio
                            End If
                        End If
                        unit = modGlodek.Iso_logk(loop_iso)


                        If modGlodek.Aqflag2(loop_iso) = 2 Then
                            i3 += (10.0# ^ modGlodek.Iso_logk(loop_iso) * k0 * yfac) ^ modGlodek.Iso_Expm(loop_iso)
                        Else
                            i3 += (10.0# ^ modGlodek.Iso_logk(loop_iso) * k0) ^ modGlodek.Iso_Expm(loop_iso)
                        End If
                    End If
                End If
            Next

            If modGlodek.Iso_ncomp(i) = 2 And modGlodek.Aqflag2(i) <> 2 Then
                If modGlodek.Iso_id1(i) = 211 Then
                    Call iadyy(2113300)
                    atotcond3 = Iady
                ElseIf modGlodek.Iso_id1(i) = 361 Then
                    Call iadyy(3613300)
                    atotcond3 = Iady
                End If
            End If
            ' The species' own term follows the loop: bulk activity early or below 1341, otherwise
            ' diffuse-layer concentration times the water ratio. t keeps the bulk activity that is
            ' divided out at the end.
            If Aiso1 < 1341 Or modGlodek.Iter < 4 Then
                t = modGlodek.C(aiso2) * unitconv_iso * 10 ^ modGlodek.Gamma(aiso2)
                If modGlodek.Aqflag2(i) = 2 Then
                    t = t * modGlodek.C(atotcond4) * 10 ^ modGlodek.Gamma(atotcond4)
                End If
                If modGlodek.Iso_ncomp(i) = 2 Then
                    t = modGlodek.C(atotcond3) * 10 ^ modGlodek.Gamma(atotcond3)
                End If
                U6 = t
                If modGlodek.Iso_ncomp(i) = 1 Then t = t / unitconv_iso
            ElseIf modGlodek.Iso_ncomp(i) = 1 Or modGlodek.Aqflag2(i) = 2 Then
                If modGlodek.SHM_HFAstate(chgt) = "Solid" Then
                    cdiff = modGlodek.C(modGlodek.DL_Diffuseplace2(aiso2))
                Else
                    cdiff = modGlodek.C(modGlodek.DL_Diffuseplace(aiso2))
                End If
                t = modGlodek.C(aiso2) * 10 ^ modGlodek.Gamma(aiso2)
                If modGlodek.Aqflag2(i) = 2 Then
                    t = t * modGlodek.C(atotcond4) * 10 ^ modGlodek.Gamma(atotcond4)
                End If
                i1 = modGlodek.C(aiso2)
                If modGlodek.Aqflag2(i) = 2 Then
                    i1 = i1 * modGlodek.C(atotcond4)
                End If
                U6 = cdiff * wratio
            ElseIf modGlodek.Iso_ncomp(i) = 2 Then
                If modGlodek.SHM_HFAstate(chgt) = "Solid" Then
                    cdiff = modGlodek.C(modGlodek.DL_Diffuseplace2(atotcond3))
                Else
                    cdiff = modGlodek.C(modGlodek.DL_Diffuseplace(atotcond3))
                End If
                t = modGlodek.C(atotcond3) * 10 ^ modGlodek.Gamma(atotcond3)
                i1 = modGlodek.C(atotcond3)
                U6 = cdiff * wratio
            End If
            r1 = (((10.0# ^ modGlodek.Iso_logk(i)) * U6) ^ modGlodek.Iso_Expm(i))
            j0 = i3 ^ pnica
            r = j0 / (1.0# + j0)
            ' mref comes from Maxgk for sites 1321 and 1322, and from the NICA tables for 1341 to
            ' 1364, matching the pnica choice above.
            If Aiso1 = 1321 Or Aiso1 = 1322 Then
                mref = modGlodek.Maxgk(i)
            ElseIf Aiso1 = 1341 Then
                mref = modGlodek.NICA_mref1(6)
            ElseIf Aiso1 = 1342 Then
                mref = modGlodek.NICA_mref2(6)
            ElseIf Aiso1 = 1343 Then
                mref = modGlodek.NICA_mref1(7)
            ElseIf Aiso1 = 1344 Then
                mref = modGlodek.NICA_mref2(7)
            ElseIf Aiso1 = 1351 Then
                mref = modGlodek.NICA_mref1(8)
            ElseIf Aiso1 = 1352 Then
                mref = modGlodek.NICA_mref2(8)
            ElseIf Aiso1 = 1353 Then
                mref = modGlodek.NICA_mref1(9)
            ElseIf Aiso1 = 1354 Then
                mref = modGlodek.NICA_mref2(9)
            ElseIf Aiso1 = 1361 Then
                mref = modGlodek.NICA_mref1(10)
            ElseIf Aiso1 = 1362 Then
                mref = modGlodek.NICA_mref2(10)
            ElseIf Aiso1 = 1363 Then
                mref = modGlodek.NICA_mref1(11)
            ElseIf Aiso1 = 1364 Then
                mref = modGlodek.NICA_mref2(11)
            End If
            r = modGlodek.Iso_Expm(i) / (mref) * valt * (r1 / i3) * r
            If modGlodek.Iso_ncomp(i) = 2 Then
                r *= 10.0# ^ modGlodek.Gk_Orig(atotcond3)
            End If
            iadyy(Aiso1)
        ElseIf modGlodek.Isomodeltype = "Temkin" Then
            ' Temkin: r = 10^logk*ln(U6) + Expm, where U6 is the activity raised to the species' a
            ' entry, times the second component's term when there is one. Iady is set to 0, so the
            ' end uses sact and qrz instead of C(Iady) and t.
            iadyy(modGlodek.Iso_id1(i))
            atotcond = Iady
            iadxx(modGlodek.Iso_id1(i))
            iso = Iadx
            sact = (modGlodek.C(atotcond) * unitconv_iso * 10 ^ modGlodek.Gamma(atotcond)) ^ modGlodek.a(i, iso)
            U6 = sact
            sact = U6 / unitconv_iso ^ modGlodek.a(i, iso)
            If modGlodek.Iso_ncomp(i) = 2 Then
                iadyy(modGlodek.Iso_id2(i))
                atotcond2 = Iady
                iadxx(modGlodek.Iso_id2(i))
                iso = Iadx
                qrz = (modGlodek.C(atotcond2) * 10 ^ modGlodek.Gamma(atotcond2)) ^ modGlodek.a(i, iso)
                U6 = U6 * qrz
            End If
            r = (10.0# ^ modGlodek.Iso_logk(i)) * Math.Log(U6) + modGlodek.Iso_Expm(i)
            Iady = 0
        End If
        mm = modGlodek.Nn(1) + modGlodek.Nn(2) + 1
        Aiso1 = modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3)
        ' These floors keep every logarithm below finite; an r at or below 0 becomes 1e-16.
        If r <= 0.0# Then r = 1.0E-16
        If t < 0.0# Then t = 1.0E-16
        If qrz < 0.0# Then qrz = 1.0E-16
        If modGlodek.C(Iady) < 0.0# Then modGlodek.C(Iady) = 1.0E-16
        ' Example: r 6e-4, C 1e-3, t 0.75, with Gk equal to Gk_Orig, give -3.2218 + 3 + 0.1249 =
        ' -0.0969.
        If Iady <> 0 Then
            v = Log10(r) - Log10(modGlodek.C(Iady)) - Log10(t) + modGlodek.Gk(i) - modGlodek.Gk_Orig(i)
        Else
            v = Log10(r) - Log10(sact) - Log10(qrz) + modGlodek.Gk(i) - modGlodek.Gk_Orig(i)
        End If

    End Sub

    ''' <summary>
    ''' For each gel surface 6 to 11 that has sites and a gel component, sets that component's T
    ''' from the charge of its species. The value is Gelfraction times -sum Spcz*C, or 1e-16 when
    ''' the sum is positive. For surface 6 the species ids lie above 17000000 and below 17989999, or
    ''' in 1701..1799.
    ''' </summary>
    Sub SHM_Gelcharge(ByRef nc As Integer)
        Dim sm As Double
        Dim j As Integer
        Dim i As Integer
        Dim uly As Long
        For iz As Integer = 6 To 11
            ' The history shifts before the update, so mGelold holds the T written on the previous
            ' call.
            mGelolder(iz) = mGelold(iz)
            mGelold(iz) = modGlodek.T(modGlodek.SHM_M1398(iz))
            sm = 0
            If modGlodek.SC_Solcon(iz) > 0.0# And modGlodek.SHM_M1398(iz) <> 0 Then
                uly = (iz + 11) * 1000000
                j = (iz + 11) * 100 + 1
                For i = 1 To nc
                    If (modGlodek.Idy(i) > uly And modGlodek.Idy(i) < uly + 989999) Or ((modGlodek.Idy(i) >= j And modGlodek.Idy(i) < j + 99)) Then
                        sm += modGlodek.Spcz(i) * modGlodek.C(i)
                    End If
                Next
                If modGlodek.SHM_Gelfraction(iz) > 0 Then
                    modGlodek.T(modGlodek.SHM_M1398(iz)) = modGlodek.SHM_Gelfraction(iz) * -sm

                End If
                If sm > 0 Then
                    modGlodek.T(modGlodek.SHM_M1398(iz)) = 10 ^ -16
                End If
                ' When solve has flagged oscillation, the new value is averaged with the last one
                ' or two. Example: new 4e-4 and previous 6e-4 give 5e-4 under mOscillation 2.
                If mOscillation = 2 Then
                    modGlodek.T(modGlodek.SHM_M1398(iz)) = (modGlodek.T(modGlodek.SHM_M1398(iz)) + mGelold(iz)) / 2
                ElseIf mOscillation = 3 Then
                    modGlodek.T(modGlodek.SHM_M1398(iz)) = (modGlodek.T(modGlodek.SHM_M1398(iz)) + mGelold(iz) + mGelolder(iz)) / 3
                End If

            End If


        Next iz
    End Sub


    ''' <summary>
    ''' Writes the counterion totals T(DL_M998) and T(DL_M999) of each active surface. They come
    ''' from the diffuse and leftover permanent charge plus the charge of species whose names end in
    ''' D or D(s). Under Idom 6, surfaces 6 and above are left to SC_adsorb1's own pass.
    ''' </summary>
    Sub SC_Particlecharge(ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
        Dim iz As Integer

        For iz = 1 To 11
            If modGlodek.SC_Solcon(iz) <= 10 ^ -310 Then
                GoTo NextSurface
            End If
            If modGlodek.SHM_Mode = "Suspension" And iz = 6 And modGlodek.DL_Counterionvalue(6) = 0 Then
                GoTo NextSurface
            End If
            If iz >= 6 Then
                If modGlodek.Idom = 6 Then
                    Exit For
                End If
            End If


            If mSigddl(iz) = 0 Then
                mSigddl(iz) = 10 ^ -16
            End If


            'Make sure that counterion accounting is done at only one surface (i.e. DL_counterAcc=1).  Then find if Diffuse layer is present for other surfaces.
            'If present, the counterion accounting is done at this surface.  If absent, no counterion accounting is done at this surface.
            If modGlodek.DL_Diffuse = True And modGlodek.Xmu > 0 Then
                'If NOT diffuse then no counterion accounting is necessary.
                If modGlodek.DL_Counterionvalue(iz) = Nothing Then GoTo NextSurface
                ' DL_Counteracc chooses which surfaces carry the counterion accounting: 1 keeps it
                ' on surfaces 1 to 5, 2 on surfaces 6 to 11. A counterion value equal to Nothing,
                ' which is 0 for a number, also skips the surface.
                If iz < 5.5 And modGlodek.DL_Counteracc = 2 Then GoTo NextSurface
                If iz > 5.5 And modGlodek.DL_Counteracc = 1 Then GoTo NextSurface
                If modGlodek.SC_Iads(iz) = 99 Then GoTo NextSurface

                'Now find total number of species in the master list
                Dim totalcond As Integer = modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3) + modGlodek.Nn(4) + modGlodek.Nn(5) + modGlodek.Nn(6)
                sumposcharge(iz) = 0
                sumnegcharge(iz) = 0
                ' The surface side starts the sums. A negative mSigddl + mSigrest becomes a
                ' positive count; otherwise it goes to the negative count. Example: -2e-3 with
                ' mCnvft 0.5 gives sumposcharge 1e-3.
                If mSigrest(iz) + mSigddl(iz) < 0 Then
                    sumposcharge(iz) = Math.Abs((mSigddl(iz) + mSigrest(iz)) * mCnvft(iz))
                Else
                    sumnegcharge(iz) = (mSigddl(iz) + mSigrest(iz)) * mCnvft(iz)
                End If
                ' Only the leading run of species names ending in D or D(s) is summed; the loop
                ' stops at the first other name, and a zero charge is skipped.
                For iat As Integer = 1 To totalcond
                    If Not Right(modGlodek.Namn(iat), 1) = "D" And Not Right(modGlodek.Namn(iat), 4) = "D(s)" Then Exit For
                    If modGlodek.Spcz(iat) = Nothing Then GoTo theend
                    If modGlodek.Spcz(iat) > 0 Then
                        sumposcharge(iz) = sumposcharge(iz) + (modGlodek.Spcz(iat) * modGlodek.C(iat))
                    ElseIf modGlodek.Spcz(iat) < 0 Then
                        sumnegcharge(iz) = sumnegcharge(iz) + (Math.Abs(modGlodek.Spcz(iat)) * modGlodek.C(iat))
                    End If
theend:
                Next

                'If overall integer is too small, need negative counter ions.
                If sumnegcharge(iz) < 0 Then
                    ' A negative balance moves to the positive side, and a zero negative total
                    ' becomes 1e-16, so both slots end up holding a nonzero T.
                    sumposcharge(iz) = -sumnegcharge(iz)
                    sumnegcharge(iz) = 10 ^ -16
                End If

                'Debye-Huckel theory fails if a surface is fully covered, then fully saturated with counterions.  Then numneg = 0.  
                'In this case numneg = 1.0e-16 and no more counterions are added to anions.  
                If sumnegcharge(iz) = Nothing Then
                    sumnegcharge(iz) = 10 ^ -16
                End If

                modGlodek.T(modGlodek.DL_M998(iz)) = sumnegcharge(iz)
                modGlodek.T(modGlodek.DL_M999(iz)) = sumposcharge(iz)
                If modGlodek.T(modGlodek.DL_M998(iz)) = Nothing Then modGlodek.T(modGlodek.DL_M998(iz)) = 10 ^ -16
                If modGlodek.T(modGlodek.DL_M999(iz)) = Nothing Then modGlodek.T(modGlodek.DL_M999(iz)) = 10 ^ -16


            End If
NextSurface:
        Next


    End Sub

    ''' <summary>
    ''' For up to three finite sorbents, recomputes SC_Solcon from how much of the solid's component
    ''' is not in dissolved species. It then rescales each site total by its finfactor and adjusts
    ''' Gk of species that use several sites. With no Nn(4) block, the capacity is 1e-16 and the
    ''' species step is skipped.
    ''' </summary>
    Sub SC_FiniteAdsorption(ByRef citer As Integer, ByRef finfactor(,) As Double, ByRef gkorig() As Double)
        Dim B1, buih, buini, BuajladdW As Double
        Dim buadsite2 As Double
        Dim bu As Integer
        Dim firstcompid, iph, siteid As Integer
        Dim adsorbmatrix As Integer
        Dim surfaddW, Innerbeta_stern As Integer
        Dim idstart, idend As Long
        Dim adsorbdiff As Integer
        Dim firstsolid As Integer
        Dim lastsolid As Integer
        Dim nc As Integer
        Dim minsorberfin As Integer

        nc = modGlodek.Nn(1) + modGlodek.Nn(2)
        firstsolid = modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3) + 1
        lastsolid = modGlodek.Nn(1) + modGlodek.Nn(2) + modGlodek.Nn(3) + modGlodek.Nn(4)
        For AdsorpNo As Integer = 1 To 3

            If modGlodek.SC_AdsorptionFiniteNo(AdsorpNo) >= 1 Then
                If modGlodek.Nn(4) = 0 Then
                    modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) = 10 ^ -16
                Else
                    For scc2 As Integer = firstsolid To lastsolid
                        If modGlodek.Namn(scc2) = modGlodek.SC_AdsorptionFiniteName(AdsorpNo) Then
                            B1 = 0.0#
                            firstcompid = modGlodek.SC_AdsorptionFiniteFirstComp(AdsorpNo)
                            ' A missing first component ends the whole call, so later sorbents are
                            ' not updated this time.
                            iadxx(firstcompid)
                            minsorberfin = Iadx
                            If minsorberfin = 0 Then
                                Exit Sub
                            End If
                            ' B1 sums C*B over species whose coefficient on that component exceeds
                            ' 0.001 in size. The remaining amount times the molar weight gives
                            ' SC_Solcon, floored at 1e-16. Example: T 0.01, B1 0.004 and weight
                            ' 100 give 0.6.
                            For scc3 As Integer = 1 To nc
                                If Math.Abs(modGlodek.B(scc3, minsorberfin)) <= 0.001 Then
                                    GoTo Och
                                End If
                                B1 = B1 + (modGlodek.C(scc3) * modGlodek.B(scc3, minsorberfin))
Och:                        Next

                            modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) = ((modGlodek.T(minsorberfin) - B1) * modGlodek.SC_AdsorptionFiniteMolWt(AdsorpNo)) ' Bruttomass balance in Mintrun is moles/L while for adsorption it is "site unit" used for reference sorber. Thus we multiply with adsorber's molar weight.

                            If modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) < 10 ^ -16 Then modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) = 10 ^ -16
                        End If
                    Next

                End If
                For iph = 1 To 6
                    If finfactor(iph, AdsorpNo) > 0 Then

                        siteid = 1610 + iph + ((modGlodek.SC_AdsorptionFiniteNo(AdsorpNo) - 1) * 20)
                        iadxx(siteid)
                        modGlodek.T(Iadx) = modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) * finfactor(iph, AdsorpNo)
                    End If
                Next
                If modGlodek.SC_Solcon(modGlodek.SC_AdsorptionFiniteNo(AdsorpNo)) = 10 ^ -16 Then GoTo NextAdsorp

                ' The species ids of the sorbent's sites lie strictly between surfaddW*10000 and
                ' (surfaddW + 5)*10000. For sorbent 2, surfaddW is 1631 and the range is 16310000
                ' to 16360000.
                surfaddW = 1611 + (modGlodek.SC_AdsorptionFiniteNo(AdsorpNo) - 1) * 20
                idstart = surfaddW * 10000
                idend = (surfaddW + 5) * 10000
                For adsorbmatrix = 1 To nc
                    If modGlodek.Idy(adsorbmatrix) > idstart And modGlodek.Idy(adsorbmatrix) < idend Then
                        adsorbdiff = modGlodek.Idy(adsorbmatrix) \ 10000
                        iadxx(adsorbdiff)
                        minsorberfin = Iadx
                        ' SC_Surf2 0: a species with B above 1.5 on its site gets Gk lowered by (B
                        ' - 1)*log10(T(site)); B 2 and T 1e-3 raise Gk by 3. SC_Surf2 1: the first
                        ' other component with B above 0.5 is paired, and Gk drops by B1*log T1 +
                        ' B2*log T2 - log(T1 + T2).
                        If modGlodek.SC_Surf2 = 0 Then
                            If modGlodek.B(adsorbmatrix, minsorberfin) > 1.5 Then
                                modGlodek.Gk(adsorbmatrix) -= (modGlodek.B(adsorbmatrix, minsorberfin) - 1) * Log10(modGlodek.T(minsorberfin))
                            End If

                        ElseIf modGlodek.SC_Surf2 = 1 Then
                            For bu = 1 To modGlodek.Nnn
                                If bu <> minsorberfin Then
                                    If modGlodek.B(adsorbmatrix, bu) > 0.5 Then
                                        Innerbeta_stern = bu
                                        Exit For
                                    End If
                                End If
                            Next
                            buih = Log10(modGlodek.T(minsorberfin))
                            buini = Log10(modGlodek.T(Innerbeta_stern))
                            BuajladdW = Log10(modGlodek.T(minsorberfin) + modGlodek.T(Innerbeta_stern))
                            buadsite2 = (((modGlodek.B(adsorbmatrix, minsorberfin) * buih) + (modGlodek.B(adsorbmatrix, Innerbeta_stern) * buini)) - BuajladdW)
                            modGlodek.Gk(adsorbmatrix) = modGlodek.Gk(adsorbmatrix) - buadsite2
                        End If

                    End If
                Next adsorbmatrix
            End If
NextAdsorp:
        Next AdsorpNo
    End Sub

    ''' <summary>
    ''' Splits the combined site amount of surfaces 6 and 7 afresh, and scales the T of their
    ''' components (Idx 1710..1798 and 1810..1898) by each surface's ratio to its original amount.
    ''' Nothing happens when Xmu exceeds 1. sc6orig and sc7orig are ByRef, so a zero reference is
    ''' filled from the current value and kept by solve.
    ''' </summary>
    Sub SHM_wssr9(ByRef nc As Integer, ByRef sc6orig As Double, ByRef sc7orig As Double, ByRef torig() As Double)
        Dim s, y, o As Double
        Dim Sitconcatot As Double
        Dim gsum As Double
        Dim b1, fh, z1(10) As Double
        Dim M, k, l As Integer
        Dim Ne As Integer

        If modGlodek.Xmu > 1 Then GoTo ret
        If sc6orig = 0 Then sc6orig = modGlodek.SC_Solcon(6)
        If sc7orig = 0 Then sc7orig = modGlodek.SC_Solcon(7)
        Sitconcatot = modGlodek.SC_Solcon(6) + modGlodek.SC_Solcon(7)
        ' s weights the per-surface SHM_Sitconca ratios by each surface's share of the sites.
        ' Nesum becomes the species charge on surfaces 6 and 7 per unit of total sites.
        s = modGlodek.SHM_Sitconca(6) / sc6orig * modGlodek.SC_Solcon(6) / Sitconcatot + (modGlodek.SHM_Sitconca(7) / sc7orig * modGlodek.SC_Solcon(7) / Sitconcatot)
        y = (modGlodek.SC_Solcon(6) + modGlodek.SC_Solcon(7)) / modGlodek.SHM_Csolid
        o = 0.001 * modGlodek.SHM_DHS0 / modGlodek.SHM_Csolid
        gsum = 0
        For M = 1 To 10
            gsum += M ^ (modGlodek.SHM_GammaV)
        Next
        If gsum = 0 Then GoTo ret
        Dim A, H As Double
        Dim Nesum As Double
        Nesum = 0.0#
        For k = 6 To 7
            If modGlodek.SC_Solcon(k) > 0 Then
                Ne = (k + 11) * 1000000
                l = (k + 11) * 100 + 1
                For M = 1 To nc
                    If (modGlodek.Idy(M) > Ne And modGlodek.Idy(M) < (Ne + 989999)) Or (modGlodek.Idy(M) >= l And modGlodek.Idy(M) < (l + 99)) Then
                        Nesum = Nesum + modGlodek.Spcz(M) * modGlodek.C(M)
                    End If
                Next
            End If
        Next
        Nesum = Nesum / Sitconcatot
        ' Each class M = 1..10 gets the share M^GammaV/gsum of Csolid*(y - o), divided by 1 +
        ' exp(SHM_Beta*1000*(0.1*s*M - |Nesum|))*Csolid. The sum plus SHM_DHS0*0.001 becomes
        ' surface 7's amount, capped at 0.99 of the total. Example: total 10 and sum 12 give 9.9
        ' to surface 7 and 0.1 to surface 6.
        For M = 1 To 10
            b1 = 0.1 * s * M
            b1 = modGlodek.SHM_Beta * 1000 * (b1 - Math.Abs(Nesum))
            b1 = 1.0# + Math.Exp(b1) * modGlodek.SHM_Csolid
            A = (M ^ (modGlodek.SHM_GammaV) * modGlodek.SHM_Csolid) * (y - o) / gsum
            H = A / b1
            z1(M) = H
        Next
        b1 = 0.0#
        For M = 1 To 10
            b1 += z1(M)
        Next M
        b1 += modGlodek.SHM_DHS0 * 0.001
        If b1 >= Sitconcatot Then b1 = 0.99 * Sitconcatot
        modGlodek.SC_Solcon(6) = Sitconcatot - b1
        modGlodek.SC_Solcon(7) = b1
        fh = modGlodek.SC_Solcon(6) / sc6orig
        Dim fh2 As Double = modGlodek.SC_Solcon(7) / sc7orig

        For M = 1 To modGlodek.Nnn
            If modGlodek.Idx(M) >= 1710 And modGlodek.Idx(M) < 1799 Then
                modGlodek.T(M) = torig(M) * fh
            ElseIf modGlodek.Idx(M) >= 1810 And modGlodek.Idx(M) < 1899 Then
                modGlodek.T(M) = torig(M) * fh2
            End If
        Next M
        ' SHM_DOCcalc is surface 7's new amount divided by 0.001*SHM_HStoC.
        modGlodek.SHM_DOCcalc = (modGlodek.SC_Solcon(7) / (0.001 * modGlodek.SHM_HStoC))
ret:

    End Sub

    ''' <summary>
    ''' Returns through korrkvot the ratio of summed B*C, over all species with Aqflag2 0 on
    ''' component id1, to the activity C*10^Gamma of the species with that id. Iso_CorrectlogK uses
    ''' it as the unit ratio. Example: sum 2e-6, C 1e-6 and Gamma -0.1 give 2e-6/7.94e-7 = 2.52.
    ''' When C at the component index is 0, the ratio is 1.
    ''' </summary>
    Sub Iso_Total_Calcratio(ByRef id1 As Integer, ByRef korrkvot As Double)
        Dim indx_ab As Integer
        Dim id2 As Integer
        Dim j As Integer
        Dim totsumma As Double

        'Calculates the sum of the total dissolved Cd or Zn bound diffuse or surface complexed.

        iadxx(id1)
        indx_ab = Iadx
        iadyy(id1)
        id2 = Iady
        totsumma = 0.0#
        For j = 1 To (modGlodek.Nn(1) + modGlodek.Nn(2))
            If modGlodek.Aqflag2(j) = 0 Then totsumma += modGlodek.B(j, indx_ab) * modGlodek.C(j)
        Next j
        If modGlodek.C(indx_ab) = 0.0# Then
            korrkvot = 1.0#
        Else
            korrkvot = totsumma / (modGlodek.C(id2) * (10 ^ modGlodek.Gamma(id2)))
        End If

    End Sub


End Module
