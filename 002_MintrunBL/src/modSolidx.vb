Option Strict Off
Option Explicit On

Module modSolidx

    Dim mSeleckt() As Double

    Public Sub solidx()
        '--------------------------------------------------------------
        'subroutine solidx is the primary subroutine for the step
        'iterative method. solidx determines if the solid phases are
        'satisfactory by calling dissolve. if a phase is determined
        'to be inadmissible it is removed, and if it has a lower
        'iteration level it is projected into the system.  then
        'saturation indexes of all solid phases in the system are
        'listed as well as the names and indexes of the liquid and gas phases
        '-------------------------------------------------------------------
        Dim conconly As String

        'flow path changed 6/20/01
        'solxx now calls either the satxx, if crc disanky has not been called, or
        'saturx is crc disanky has been called.	by calling satbxx, the subroutine
        'solxx is bypassed

        Action = "finished"

        ' satur refills mSeleckt only from the first row after the Nn(4) group, so earlier entries
        ' are 0. If there are no gases, satur returns and the array stays erased.
        Erase mSeleckt

        'calculate the amount of each solid phase present in the system
        'before being called.  this only needs to be done once, if crc disanky has
        'not been called.  if crc disanky has been called, then this task
        'is done in amountofsolids

        Dim SumMinGas As Int32 = Nn(3) + Nn(4)

        ' AmountofSolids is skipped when the Nn(3) and Nn(4) groups are empty. Passing "n" makes
        ' it update T and Gk as well.
        If SumMinGas <> 0 Then
            conconly = "n"
            AmountofSolids(conconly)
        End If

        'call (for the first time) the subroutine sat
        satur()

        'call subroutine dissolve to deterimine whether
        'any solid phases are inadmissible.  if so,
        'phase number will be returned to solpun as
        'negative values.  in any case the saturation
        'indicies for all solid phases with a nonzero
        'amount will be filed in array sk for later output
        dissolve()

        ' Only one change is made per call: when a phase was dissolved, precipitation waits for
        ' the next call.
        If Action = "dissolved" Then Exit Sub

        precipit()
        Exit Sub
        '---------------------------------------------------------------
    End Sub
    Sub iap()
        Dim N(20) As Int32
        Dim Gg(12) As Single
        Dim Idep(12) As Int32
        Dim M As Int32
        Dim botterm As String
        'flow path changed 6/20/01
        'make iap independant of call from crc disanky
        Dim Kfound, I, J, L As Int32
        Dim Aa, Activepo, Cite, Phasename As String
        Dim nterms As Int32
        Dim Q, p, Dysolv As Double
        Dim Dvr, Pl, Bg, N9, Dijk, Ecoef, Ik, Tstarop As Single
        Dim Logkr As Double
        Dim S As Int32

        If Kkthr = 2 Then
            Exit Sub
        End If

        System.Array.Clear(Gg, 0, Gg.Length)
        System.Array.Clear(Idep, 0, Idep.Length)

        ' The arrays are sized to 20, so the record with name 0 must come no later than the 20th.
        M = 1

        'print header line
        FileSystem.Seek(7, 1)
        ' Position 1 is the start of file 7, so the first field read is the header.
        FileSystem.Input(7, Aa)

        Dim Pt(20), H(20), B(20), Gm(20), G(20), T(20), D(20) As Double
        Dim Mk As Int32

        Do

            'begin reading in model database for each phase
            'print output in crc disanky order

            'flow path changed 6/20/01
            'read model parameters and conditionsfrom sdabase
            FileSystem.Input(7, N(M))
            FileSystem.Input(7, Aa)

            'read model parameters and conditions from sdabase model
            FileSystem.Input(7, Pt(M))
            FileSystem.Input(7, H(M))
            FileSystem.Input(7, B(M))
            FileSystem.Input(7, Gm(M))
            FileSystem.Input(7, G(M))
            FileSystem.Input(7, T(M))
            FileSystem.Input(7, D(M))

            'read in citation because this is where newer models switch to string variable
            FileSystem.Input(7, Cite)

            '     If next Name is zero then we have read in all of the phases in
            '     the database.  Seek(7,1) resets reading to read parameters instead
            '     of the name (a 0 or 0.0).
            If (N(M) = 0) Then
                ' Leaves file 7 at its start for the next read.
                FileSystem.Seek(7, 1)
                Exit Do
            End If

            M = M + 1
        Loop

        ' Mk must be saved here because M is reused as a loop index below.
        Mk = M - 1

        L = 0

        'sdabase has been closed and reopened and is reading to the first
        'phase in the data base
        FileSystem.FileOpen(4, Sdabase, OpenMode.Input)

        'read model output for each phase.  finish iap at end of data set.
        Do
            ' A Kfound of 0 marks the end of the data and is the only way out of this loop. File 4
            ' is closed only there.
            FileSystem.Input(4, Kfound)

            If Kfound = 0 Then

                'close sdabase file
                FileSystem.FileClose(4)

                Exit Sub

            End If

            ' Cleared for each record so terms from a longer previous record do not carry over.
            ' nterms may be at most 12.
            System.Array.Clear(Gg, 0, Gg.Length)
            System.Array.Clear(Idep, 0, Idep.Length)
            '******************************flow path changed 6/20/01

            'read data base results for model under consideration
            FileSystem.Input(4, Phasename)
            FileSystem.Input(4, Dvr)
            FileSystem.Input(4, Logkr)
            FileSystem.Input(4, Pl)
            FileSystem.Input(4, Bg)
            FileSystem.Input(4, N9)
            FileSystem.Input(4, Dijk)
            FileSystem.Input(4, Ecoef)
            FileSystem.Input(4, Ik)
            FileSystem.Input(4, nterms)
            For I = 1 To nterms
                FileSystem.Input(4, Gg(I))
                FileSystem.Input(4, Idep(I))
            Next

            'read solid-aqueous reaction temperature
            FileSystem.Input(4, Tstarop)
            FileSystem.Input(4, Aa)
            'changed activepo position 8/11/03
            FileSystem.Input(4, Activepo)

            botterm = ""
            'begin to calculate dysolv, which is the first term in the eq to calculate iap
            Q = 0.0#

            For M = 1 To nterms
                'get iadx
                iadxx(Idep(M))
                J = Iadx
                ' A species not in the current system skips the whole phase, so no sweep value is
                ' written for it.
                If J = 0 Then
                    GoTo goagin
                End If

                Q = Q + Gg(M) * Gx(J)

            Next

            If (Kount <> 0) Then
                'see if the model is listed in idydum
                For M = 1 To Kount

                    If (Idydum(M) = Kfound) Then
                        botterm = "**"
                    End If
                Next

            End If

            'begin calculating the second term in iap
            p = Logkr - Dvr * Vh
            ' p stays Logkr - Dvr*Vh unless a database record matches Kfound and Pl is not 1; then
            ' the first match's temperature fit replaces it. Example: with only Pt = -8.48 set and
            ' all other coefficients 0, p = -8.48 at any temperature.
            For M = 1 To Mk
                If (N(M) = Kfound) And (Pl <> 1) Then
                    Dim Tempx As Double
                    Tempx = (Pt(M) + H(M) * Tempk + B(M) / Tempk)
                    p = Tempx + Gm(M) * Log10(Tempk) + G(M) * Tempk * Tempk + T(M) / (Tempk * Tempk) + D(M) / Math.Sqrt(Tempk)
                    Exit For
                End If
            Next

            'now calculate the value of iap
            Dysolv = Q + p

            '  first determine if any phases are unstable
            '  if in states under or over allow only unstable phases
            'by definition viol is 0 except when state is "over"
            'when viol<0, we have supersaturation.  hence we force viol<0
            If ((State = "over") And (Dysolv < 0)) Then
                GoTo goagin
            End If

            'by definition viol is 0 except when state is "under"
            'when viol>0, we have undersaturation.  hence we force viol>0
            If ((State = "under") And (Dysolv > 0)) Then
                GoTo goagin
            End If

            'catch all to make sure dysolv is in the requested error tolerance
            If (Dysolv < Minsatval) Or (Dysolv > Maxsatval) Then
                ' Phases outside the Minsatval to Maxsatval window write no sweep value.
                GoTo goagin
            End If

            'output log green curve value
            For S = 2 To Countess

                ' Index 1 of the sweep list is never matched. Dysolv goes to saturation index
                ' entries and Q to log IAP entries.
                If Phasename = Coname(S) Then
                    If Cotype(S) = "Saturation index" Then
                        Sweepvalue(S) = Dysolv
                    End If

                    If Cotype(S) = "log IAP" Then
                        Sweepvalue(S) = Q
                    End If

                End If

            Next S

goagin:
            'goes back up a level to the "begin to read next model" loop
        Loop

    End Sub
    Public Function Log10(ByRef X As Double) As Double

        'do not have visual basic log 10.  calculate it
        '-------------------------------------------------------------------

        ' Math.Log gives negative infinity for 0 and NaN for negative X, and these pass through.
        ' Example: Log10(1000) is 3 within rounding.
        Log10 = Math.Log(X) / Math.Log(10.0#)

        Exit Function
    End Function
    Sub satur()
        '     -------------------------------------------------------------------
        '
        '          subroutine satur initializes the problem and calculates
        '          the pivot selection function for all species
        '    widened format statement 13.2 to 13.8 12-6-87

        'this subroutine loops though all of the minerals and gases.
        'for each one it initializes pivot value, ii in both the t and
        'the a matrices. otherwise it calculates the pivot selection function
        'based on the current concentration of the mineral (still solid
        'or gaseous).

        'this subroutine is called by both solidsat (crc disrxn) and
        'solidx (crc disanky). hence we need to do both minerals and gases

        '     ------------------------------------------------------------------

        Dim I, J, L As Int32
        Dim Tt, Sum As Double

        'first check and see if any gases are present.  if not, exit subroutine
        If (Nn(5) + Nn(6) = 0) Then Exit Sub

        'at this point in time we know that gases do exist.
        'we just need to calcualte the pivot selection function
        'for the gases

        J = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        Dim Nrow As Int32
        Nrow = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        'alwayas preserve
        ReDim Preserve mSeleckt(Nrow)

        For I = J To Nrow
            'set tt = the perfect match for the solid or gas
            Tt = Gk(I)

            'sum will be the sum of the variables if the aqueous species are of
            'type minus by loop over all aqueous species (all columns in a matrix)
            Sum = 0.0#

            For L = 1 To Nnn

                'loop over all minerals and gases (all rows in matrix a)

                Tt = Tt + a(I, L) * Gx(L)

                'only aqueous species are counted for the stepwise iteration method
                If (Idx(L) = 2) Then GoTo skip13

                'sum total moles of aqueous species in linked system to compute
                'the pivot selection function for minerals and gases
                'this method was stolen from subroutine maxcbi (point cut down method)

                Sum = Sum + Math.Abs(a(I, L))
skip13:
            Next L

            Gc(I) = Tt

            ' Any Tt of magnitude 100 or more gives C = 0, positive values included.
            If (Math.Abs(Tt) < 100.0) Then
                C(I) = 10 ^ (Tt)
            Else
                C(I) = 0.0#
            End If

            ' Example: Gc = -2 and Sum = 4 give a selection value of -0.5. With no counted
            ' coefficients, Gc is used unscaled.
            If (Sum <= D0min) Then
                mSeleckt(I) = Gc(I)
            Else
                mSeleckt(I) = Gc(I) / Sum
            End If

        Next I

        Exit Sub
    End Sub
    Sub dissolve()
        Dim row As Int32
        'm1 was a short integer but it was used overflowing
        Dim m1 As Int32

        'objective of dissolve is to determine which solids are dissolved
        'and which solids should be dissolved.  a solid is dissolved if it
        'appears undersaturated.
        'to dissolve a solid the phase is placed in the a array and the t
        'array is reinitialized.
        'no solid phases have reacted
        If Nn(4) = 0 Then Exit Sub
        Imin = 0
        'find the most inadmissible phase
        Dim M3 As Int32
        Dim M4 As Int32
        Dim minerallimit As Double

        minerallimit = 0.0#

        'loop over all non nz solid phases to determine which is inadmissible

        M3 = Nn(1) + Nn(2) + Nn(3) + 1
        M4 = Nn(1) + Nn(2) + Nn(3) + Nn(4)

        ' C of these rows holds the amount from AmountofSolids, which can be negative. Only
        ' negative amounts qualify, the most negative wins, and the first row is kept on ties.
        For row = M3 To M4
            'only dissolve phases that are oversaturated
            If (C(row) >= minerallimit) Then GoTo nexti

            'savs is the most inadmissible (most oversaturated)
            minerallimit = C(row)
            Imin = row
nexti:
        Next row

        'mark that no phase is oversaturated when imin is =0
        If Imin = 0 Then Exit Sub

        'a phase is inadmissible.  dissolve it
        If ((Iprint = 2 Or Iprint = 0) And K1 = 0) Then
            outcmp()
            Lastime = "n"
            Dontprintspecies = True
            outspc()
            Dontprintspecies = False
            outpc()
            State = "over"
            iap()
        End If

        ' exrow is given the last solid row M4. Once Nn(4) drops and Nn(5) rises, that row counts
        ' in the Nn(5) group, so the counters must change after the exchange.
        exrow(Imin, M4)

        Nn(5) = Nn(5) + 1
        Nn(4) = Nn(4) - 1
        m1 = M4
        Action = "dissolved"
        Exit Sub
    End Sub
    Sub precipit()
        'm5 was a short integer but being used overflowing
        Dim M5, M7, M8, M9 As Int32
        Dim Gm5(24) As Int32

        Dim M4 As Int32
        Dim m1 As Int32
        Dim Lnam As String
        Dim M6 As Int32
        Dim Mm4 As Int32
        Dim M10 As Int32
        Dim Mlast As Int32

        '*****************************************************
        '***         this subroutine uses the       **********
        '***         logic to limit netgain to 1    **********
        '*****************************************************
        Netgain = 0

        '------------------------------------------------------------------------
        'calculate the pivot selection function for all currently unsaturated
        'phases.
        'find the best candidate phase

        Dim Row, Candidates, Firstrow, Lastrow, Startrow As Int32
        Dim minerallimit As Double
        Dim Prv As String
        Dim Printpass As Int32
        Dim Passes, Gm5count As Int32

        Passes = 0
        Gm5count = 0
        Printpass = 1

Again:
        minerallimit = 0.0#

        Candidates = 0

        M4 = 0
        Firstrow = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        Lastrow = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
        For Row = Firstrow To Lastrow
            'only new phases are considered
            If (mSeleckt(Row) < 0.0#) Then
                GoTo Increment
            End If

            Candidates = Candidates + 1

            ' The comparison is strict and starts from 0.0, so a value of 0 is never chosen and on
            ' ties the lowest row wins.
            If (mSeleckt(Row) > minerallimit) Then
                minerallimit = mSeleckt(Row)
                M4 = Row
            End If
Increment:
        Next Row

        'm4=0 implies there are no more solids with pivot values
        If M4 = 0 Then Exit Sub

        Passes = Passes + 1
        Netgain = Netgain + 1

        If (Printpass = 1) AndAlso ((Iprint = 2 Or Iprint = 0) And K1 = 0) Then
            outcmp()
            Lastime = "n"
            Dontprintspecies = True
            outspc()
            Dontprintspecies = False
            outpc()
            State = "over"
            iap()
            Printpass = Printpass + 1
        End If

        'remember idy(m1) contains which row it should be in
        m1 = Idy(M4)

        exrow(M4, Firstrow)

        ' After exrow, the phase that was at Firstrow sits in row M4, so its selection value is
        ' copied with it. Firstrow becomes the last solid row and is no longer scanned.
        mSeleckt(M4) = mSeleckt(Firstrow)
        Nn(4) = Nn(4) + 1
        Nn(5) = Nn(5) - 1

        'first check to see if precipitating phase ever showed up
        '     ------------------------------------------------
        phasechk(Prv)

        If (Prv = "y") Then
            '     ------------------------------------------------

            Nn(4) = Nn(4) - 1
            Nn(5) = Nn(5) + 1
            ' Calling exrow again on the same pair swaps the rows back. Together with the restored
            ' counters, this undoes the trial precipitation before the conflicting phase is handed
            ' to dissolv2.
            exrow(M4, Firstrow)

            iadyy(m1)
            M4 = Iady
            dissolv2(M4)

            If (Action = "dissolved") Then

                Firstrow = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1

                iadyy(m1)
                M4 = Iady

                'move the bad phase to its original location
                exrow(M4, Firstrow)
                Nn(4) = Nn(4) + 1
                Nn(5) = Nn(5) - 1

                iadyy(m1)
                M4 = Iady
                Mlast = M4
                ' The decrement below cancels the increment made for this pass, so a replaced
                ' phase adds nothing to Netgain.
                Action = "replaced"
                'Netgain counts replaced also, just use as flag.
                Netgain = Netgain - 1

                Exit Sub
            End If
        Else
            iadyy(m1)
            M4 = Iady

            ' Gm5 lists the Idx values of the new phase's columns that are not open. Gm5count is not
            ' reset at Again, so the list builds up over both passes. Gm5 holds at most 24
            ' entries.
            For M6 = 1 To Nnn

                Lnam = "n"

                If (Math.Abs(a(M4, M6)) > R0min) Then

                    For Mm4 = 1 To Nopen
                        If (Idx(M6) = Idxopen(Mm4)) Then Lnam = "y"
                    Next

                    If (Lnam = "n") Then
                        Gm5count = Gm5count + 1
                        Gm5(Gm5count) = Idx(M6)

                    End If

                End If

            Next
            'we need to look to see if our mineral / gas is going to give
            '     singularities.
            '     ---------------------------------------------------------

            Startrow = Firstrow + 1

            M8 = 0

            M7 = 0

            M9 = Lastrow + Nn(6)

            ReDim Preserve mSeleckt(Lastrow)
            For Row = Startrow To Lastrow
                ' A candidate that touches any non-open column used by the new phase gets a
                ' selection value of 0. It stays non-negative, so it still counts in M7, but it
                ' can never beat the starting limit of 0.0 on the next pass.
                If (mSeleckt(Row) < 0.0#) Then GoTo Increment1

                M7 = M7 + 1

                'go through a second time to see if in bad m5 list
                Lnam = "n"

                For M6 = 1 To Nnn
                    If (Math.Abs(a(Row, M6)) > R0min) Then
                        For M10 = 1 To Gm5count
                            If (Idx(M6) = Gm5(M10)) Then Lnam = "y"
                        Next
                    End If

                Next

                If (Lnam = "y") Then
                    'give a value of 0.0# but do not take it away
                    mSeleckt(Row) = 0.0#
                    M8 = M8 + 1
                End If

Increment1:
            Next Row

            For M6 = 1 To Nnn

                If (Tdissolved(M6) = "t") Or (Tdissolved(M6) = "y") Then
                    ' Only components marked "t" or "y" that the new phase holds with a positive B
                    ' coefficient get their totals recomputed.
                    If (B(M4, M6) > 0) Then CalculateNewT(M6)
                End If

            Next

            M5 = M7 - M8

            Mlast = M4
            Action = "precipitated"

            ' A second pass runs only on the first trip through Again, and only if more than two
            ' remaining candidates were not blocked. At most two phases are added per call.
            If (M5 > 2) And (Passes < 2) Then
                GoTo Again
            End If
        End If

    End Sub
    Public Sub phasechk(ByRef prv As String)
        '     --------------------------------------------------------------

        Dim Tst(,) As Double
        Dim I, j, L, M, N, O, M1, M2, m3, Kk As Int32

        'run through excolck to make sure we have not created a question
        'set up a dummy array to do this work

        Dim M4 As Int32
        M4 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        ' The reduction works on a copy so that a keeps its values.
        ReDim Tst(M4, Nnn)

        For I = 1 To M4
            For L = 1 To Nnn
                Tst(I, L) = a(I, L)
            Next
        Next

        '     zr1 cannot be done if no solids are present
        'start to do the gas/solid check

        m3 = Nn(3) + Nn(4)

        If (m3 = 0) Then
            Exit Sub
        End If

        'set m4 start and end rows
        j = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        M = Nnn + 1

        ' prv is set only after the no-solid check, so when Nn(3)+Nn(4) is 0 the caller's value
        ' comes back unchanged.
        prv = "n"

        For Kk = 1 To m3

            j = j - 1
            M = M - 1

            ' Columns are scanned from M down to 1. If every entry of row j is within 0.001 of
            ' zero, the row has been reduced away and prv becomes "y".
            For L = 1 To M

                O = M - (L - 1)

                'look for non zero elements
                If (Math.Abs(Tst(j, O)) > 0.001) Then
                    GoTo Skip
                End If

            Next L

            'if we made it all the way through without nz's then we got one, bail out
            prv = "y"
            Exit Sub

            'need to do excolck so that we lose no values and do reduction
            '     ------------------------------------------------------------
Skip:
            ' After GoTo Skip, L still holds its value at the jump, so N is the column of the
            ' nonzero entry found. excolck then swaps that column into position M.
            N = M - (L - 1)

            'excolck exchanges gases and minerals
            Call excolck(N, M, Tst)

            M1 = M - 1
            M2 = j - 1

            For I = 1 To M2
                For L = 1 To M1

                    If (Math.Abs(Tst(j, L)) > R0min) And (Math.Abs(Tst(I, M)) > R0min) Then
                        Tst(I, L) = Tst(I, L) - Tst(j, L) * Tst(I, M) / Tst(j, M)
                    End If

                Next L
            Next I

        Next Kk
    End Sub

    Sub excolck(ByRef j0 As Int32, ByRef jj As Int32, ByRef atst(,) As Double)

        Dim I As Int32, Sum As Double
        'next we must exchange the two columns of a and t so the subsequent
        For I = 1 To Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

            ' Swaps the two columns across all rows in use.
            Sum = atst(I, j0)
            atst(I, j0) = atst(I, jj)
            atst(I, jj) = Sum

        Next I

    End Sub
    Sub dissolv2(ByRef imaxx As Int32)
        Dim I, J, L As Int32, Aa As String
        Dim Pl(24) As Double
        Dim Gd(24) As Int32
        Dim compids(24), mineralids(24) As Int32
        Dim noflip, N6, subscript As Int32
        Dim M3, jmin, m6, jc As Int32
        Dim Flip As Int32
        Dim Xmin As Double
        Dim Ydiv, Ddiv As Single
        Dim cw(24) As Double

        'with max solid phase gone to sat, locate the pseudo phase
        'to the system
        'flow path changed 6/20/01
        '     -------------------------------------------------------------
        noflip = 0
        Flip = 0

        For J = 1 To Nnn

            ' Columns with Idx 2 are left out, and only coefficients larger than 0.001 in size
            ' count.
            If (Math.Abs(a(imaxx, J)) > 0.001) And Not (Idx(J) = 2) Then

                'add a count to noflip
                noflip = noflip + 1

                'populate g1 with the dx numbers of the m2
                Gd(noflip) = Idx(J)
            End If
        Next

        'find first index of a solid phase and first index of a gas
        J = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        L = J + Nn(5) - 1
        M3 = 0

        'remove zero elements (mineral not conatined in this mineral)
        For I = 1 To noflip

            If (Gd(I) <> 0) Then
                M3 = M3 + 1
                compids(M3) = Gd(I)
            End If
        Next

        jmin = M3

        System.Array.Clear(mineralids, 0, mineralids.Length)

        Imin = 0

        'loop over equations
        Xmin = 0.0#

        jc = 0

        For I = 1 To jmin

            For J = 1 To Nxf
                ' Only the first matching type 4 entry per component is taken. Pl keeps that
                ' phase's C for the weighting below.
                If (Idepend(J, 2) = compids(I)) And (Idepend(J, 3) = 4) Then

                    'a mineral has been located
                    iadyy(Idepend(J, 1))

                    jc = jc + 1

                    Pl(jc) = C(Iady)
                    mineralids(jc) = Idepend(J, 1)

                    Exit For
                End If
            Next
        Next

        If (jc = 0) Then

            For I = 1 To jmin
                Ydiv = compids(I) \ 10

                For J = 1 To Nxf

                    Ddiv = Idepend(J, 2) \ 10

                    If (Ddiv = Ydiv) And (Idepend(J, 3) = 4) Then

                        iadyy(Idepend(J, 1))

                        Imin = Iady

                        GoTo nxcode2

                    End If

                Next

            Next

            'the model has not been found yet.  must use alternate search method
            If (Imin = 0) Then
                ' With no candidate found, imaxx goes on the exclusion list with code 2. The sub
                ' then returns without setting Action, so the caller's dissolved check does not
                ' fire.
                Iflag = 2
                Nexclude = Nexclude + 1
                Newexcl(Nexclude) = Namn(imaxx)

                Iexcode(Nexclude) = Iflag
                Call exclude(imaxx, Flip)

                Exit Sub

            End If

            'not more than one phase on  the list, alternative procedure is not required
        ElseIf (jc = 1) Then

            iadyy(mineralids(1))
            Imin = Iady
        ElseIf (jc >= 2) Then

            'more than one phase on the list, must use alternative procedure
            For J = 1 To jc

                cw(J) = 0.0#

                iadyy(mineralids(J))
                I = Iady

                For m6 = 1 To Nnn

                    Aa = "n"
                    For N6 = 1 To Nopen
                        If (Idx(m6) = Idxopen(N6)) Then Aa = "y"
                    Next

                    If (Idx(m6) = 2) Then Aa = "y"

                    ' Weight is the phase's C times the sum of its positive coefficients in
                    ' columns that are neither open nor Idx 2. Example: C = 0.5 with coefficients
                    ' 1 and 2 gives 1.5. The smallest weight wins, and ties keep the earlier
                    ' entry.
                    If (Aa = "n") And (a(I, m6) > 0) Then cw(J) = cw(J) + a(I, m6) * Pl(J)
                Next
            Next

            Xmin = cw(1)
            iadyy(mineralids(1))
            If (Iady <> 0) Then
                Imin = Iady
            End If

            For J = 1 To jc

                If (cw(J) < Xmin) Then
                    Xmin = cw(J)
                    iadyy(mineralids(J))
                    Imin = Iady
                End If

            Next

        End If

        '     -------------------------------------------------------------
nxcode2:
        subscript = Imin

        ' Sentfromprocedure is set only for the duration of the switcher call.
        Sentfromprocedure = "dissolv2"

        switcher(subscript, 0, 0)
        Action = "dissolved"
        Sentfromprocedure = vbNullString

    End Sub

    Sub AmountofSolids(ByRef conconly As String)
        Dim Gamma As Double
        Dim Alpha As Double
        Dim I, J, M, N, O, M1 As Int32
        Dim Isolid As Int32

        '  modified the computation of tsolve to use concentrations only 12-27-91

        'calculate the amount of a condensed phase in the database
        'matrix reduction can not be used as in exrow because the non key
        'phases must not be lost, therefore b(k,i)*c(k) is substracted from
        's(i) which is constantly recalculated
        M = Nn(3) + Nn(4)

        Dim S() As Double
        ReDim S(Nnn)

        J = Nn(1) + Nn(2)
        O = Nnn - M + 1

        ReDim S(Nnn)

        Dim L As Int32
        For N = O To Nnn
            ' S(N) starts as the negative total and adds what the first Nn(1)+Nn(2) rows already
            ' account for.
            S(N) = -T(N)

            For I = 1 To J
                S(N) = S(N) + B(I, N) * C(I)
            Next
        Next

        'begin to strip (new 1/1/87)
        J = Nn(1) + Nn(2) + 1
        O = Nnn - M + 1

        For Isolid = 1 To M

            ' For rows with Aqflag > 0, the computed amount is used only to update S. C and Gc are
            ' put back afterwards.
            If (Aqflag(J) > 0.0#) Then
                Gamma = C(J)
                Alpha = Gc(J)
            End If

            ' S(O) is the residual of column O, and C(J) is the amount that cancels it. Example:
            ' S(O) = -0.3 and B(J,O) = 1.5 give C(J) = 0.2 and Gc(J) of about -0.699.
            C(J) = -S(O) / B(J, O)

            Dim Namo As String
            Namo = Namn(J)

            Dim M5 As Int32
            M5 = Idx(O)

            'beware of the div by zero problem
            If (Math.Abs(C(J)) <= D0min) Then
                Gc(J) = 0.0#
            Else
                Gc(J) = Log10(Math.Abs(C(J)))
            End If

            For N = O To Nnn
                S(N) = S(N) + B(J, N) * C(J)
            Next

            L = O - 1
            M1 = J - 1

            If (Aqflag(J) > 0.0#) Then
                C(J) = Gamma
                Gc(J) = Alpha
            End If

            Dim Dum As Double
            Dum = Gk(J)

            For I = 1 To L
                Dum = Dum + a(J, I) * Gx(I)
            Next

            ' With Chargeoption on, the column with Idx 330 keeps its Gx so the aqueous
            ' calculation sees the given value.
            If ((Idx(O) = 330) And (Chargeoption = True)) Then
                'keep water activity at value for aqueous species calculation
            Else
                ' Solves row J for the unknown of column O from the columns before it: Gx(O) =
                ' -(Gk(J) + sum of a(J,I)*Gx(I)) / a(J,O).
                Gx(O) = -Dum / a(J, O)

                X(O) = 10.0 ^ Gx(O)
            End If

            'now we have the value of the variable, go back and subsitute it into
            'rows j and bk to j
            For I = 1 To M1
                For N = 1 To L
                    If ((Math.Abs(B(J, N)) > 0.0#) And (Math.Abs(B(I, O)) > 0.0#)) Then
                        B(I, N) = B(I, N) + B(J, N) * B(I, O) / B(J, O)
                    End If

                    If ((Math.Abs(a(J, N)) > R0min) And (Math.Abs(a(I, O)) > R0min)) Then
                        a(I, N) = a(I, N) + a(J, N) * a(I, O) / a(J, O)
                    End If

                    ' Entries smaller than 0.001 in size are set to zero after substitution.
                    If (Math.Abs(B(I, N)) < 0.001) Then B(I, N) = 0.0#

                    If (Math.Abs(a(I, N)) < 0.001) Then a(I, N) = 0.0#
                Next
            Next

            'only do stuff for normal equilibrium calculation

            If (conconly = "n") Then

                For N = 1 To L
                    If (B(J, O) <> 0.0#) Then T(N) = T(N) + B(J, N) * T(O) / B(J, O)
                Next

                '***************************************************************
                '*********** correct the k vector                        *********
                For I = 1 To M1
                    If (a(J, O) <> 0.0#) Then Gk(I) = Gk(I) + a(I, O) * Gk(J) / a(J, O)
                Next
            End If

            'symmetric loop terminates when mineral is considered
            J = J + 1
            O = O + 1
        Next Isolid
        'begin stripping the next mineral or gas

        Exit Sub
    End Sub

    Sub CalculateNewT(ByRef j0 As Int32)
        Dim I As Int32

        Dim R As Double = 0.0#
        Dim L As Int32 = Nn(1) + Nn(2)
        ' R sums what the first Nn(1)+Nn(2) rows hold in column j0. The old total is kept in
        ' Tttorig before it is replaced.
        For I = 1 To L
            R = R + B(I, j0) * C(I)
        Next

        'second value for t
        Tttorig(j0) = T(j0)
        T(j0) = R
        If Tdissolved(j0) = "y" Then Tttorigflag = 1
        If Tdissolved(j0) = "t" Then Tttorigflag = 2
        ' Marking "n" stops later precipitations from recomputing this total. Tttorigflag keeps
        ' only the flag from the last call.
        Tdissolved(j0) = "n"

        Exit Sub
    End Sub
End Module
