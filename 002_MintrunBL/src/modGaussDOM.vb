''' <summary>
''' Computes values for six groups of species tied to component ids GAU_Idclf to GAU_Idcll,
''' averaging each species' amount over a normal spread of log10 terms by 32-point Gauss–Hermite
''' quadrature. GAU_ReadParam resets the group counters and reads the group amounts, so it must run
''' before GAU_Input, which loads species records into the shared arrays and the private group
''' tables. GAU_domprep turns the amounts into totals T. GAU_cligz writes Spcz, which GAU_clmact
''' squares into Gamma, and GAU_composit reads that Gamma when it returns a species' log10 sum and
''' adds terms into Z.
''' </summary>
Module modGaussDOM

    ''' <summary>
    ''' Group tables are indexed (row, group 1..6), and each group holds at most 14 rows, one per
    ''' accepted record, counted in mNrxcl. mIdrxcl holds each row's species id. mIdxcl lists a
    ''' group's distinct components, and an id's position in it is its Stoica column. mJmaxcl and
    ''' mJptacl say, for each row, how many Stoica columns are nonzero and which ones.
    ''' </summary>
    Private mBligand(14, 6) As Single, mCs As Single, mDocmg As Single
    Private mGkcl(14, 6) As Single, mIdxPOC As Integer, mMolwt As Single
    Private mPocmg As Single, mPrcntc As Single, mSigma(6) As Single

    Private mNrxcl(6) As Integer, mIdrxcl(14, 6) As Integer, mIdxcl(14, 6) As Integer, mJmaxcl(14, 6) As Integer
    Private mJptacl(14, 4, 6) As Integer

    Private mSpczcl(14, 6) As Single, mTotacid(6) As Single

    ''' <summary>
    ''' mNrxcl and the id tables are reset here and nowhere else in the module, so a second
    ''' GAU_Input without this call appends rows after the old ones. The five values are read from
    ''' file 1 in this fixed order.
    ''' </summary>
    Sub GAU_ReadParam()

        Array.Clear(mNrxcl, 0, mNrxcl.Length)

        Array.Clear(mIdrxcl, 0, mIdrxcl.Length)

        Array.Clear(mIdxcl, 0, mIdxcl.Length)

        Input(1, mDocmg)

        Input(1, mPocmg)

        Input(1, mIdxPOC)

        Input(1, mPrcntc)

        Input(1, mMolwt)

        ' VARIABLE mode, which GAU_domprep and GAU_cligz test for, needs Idom = 2 and a zero
        ' mPocmg; any other input keeps FIXED.
        GAU_Domchrg = "FIXED"
        If Idom = 2 And mPocmg = 0.0! Then GAU_Domchrg = "VARIABLE"

    End Sub

    ''' <summary>
    ''' On entry i is the count of species rows already filled, and each accepted record goes to row
    ''' i + 1. A record is a ten-value header ending with n (at most 12), then n triples of aIn, bIn
    ''' and Iads values, then Tacsum, asite and mincharge. On exit Nn(2) is the count added and i is
    ''' Nn(1) + Nn(2).
    ''' </summary>
    Sub GAU_Input(ByRef i As Integer)

        Dim aIn(12) As Single
        Dim asite As String
        Dim bIn(12) As Single
        Dim sDh As Single
        Dim sDha As Single
        Dim sDhb As Single
        Dim sGk As Double
        Dim sMaxgk As Single
        Dim Molwt As Single
        Dim sNamn As String
        Dim Phgz As Single
        Dim Iads(12) As Integer
        Dim mincharge As String
        Dim mtot As Integer
        Dim n As Integer
        Dim Ng As Integer
        Dim nr As Integer
        Dim Tacsum As Single
        Dim nacid(6) As Integer
        Dim listed As String
        Dim ij As Integer
        Dim ik As Integer
        Dim j As Integer
        Dim k As Integer

        Array.Clear(mTotacid, 0, mTotacid.Length)

        FileOpen(14, Odabase, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

        ij = i

L100:   'UPGRADE_WARNING: Input has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DA7A8862B1D"'

        Input(14, mtot)

        Input(14, sNamn)

        Input(14, sDh)

        Input(14, sGk)

        Input(14, sMaxgk)

        Input(14, Molwt)

        Input(14, Phgz)

        Input(14, sDha)

        Input(14, sDhb)

        Input(14, n)
        ' The full header is read before this test, so the closing record with mtot = 0 must still
        ' hold ten values.
        If EOF(14) Or mtot = 0 Then GoTo L101

        For j = 1 To n
            'UPGRADE_WARNING: Input has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DA7A8862B1D"'
            Input(14, aIn(j))

            Input(14, bIn(j))

            Input(14, Iads(j))
        Next j

        Input(14, Tacsum)

        Input(14, asite)

        Input(14, mincharge)

        ' One component giving Iadx = 0 drops the whole record without advancing i. Its lines are
        ' already consumed, so reading resumes at the next record.
        For j = 1 To n
            iadxx(Iads(j))
            If (Iadx = 0) Then
                GoTo L100
            End If
        Next j

        i = i + 1

        Idy(i) = mtot

        Gk(i) = sGk

        Dha(i) = sDha

        Dhb(i) = sDhb

        If mtot = 1443300 Then mTotacid(1) = Tacsum

        If mtot = 1453300 Then mTotacid(2) = Tacsum

        If mtot = 1463300 Then mTotacid(3) = Tacsum

        If mtot = 1473300 Then mTotacid(4) = Tacsum

        If mtot = 1483300 Then mTotacid(5) = Tacsum

        If mtot = 1493300 Then mTotacid(6) = Tacsum

        Spcz(i) = Phgz

        Dh(i) = sDh

        Namn(i) = sNamn

        Maxgk(i) = sMaxgk

        Alkfct(i) = 0.0#

        For j = 1 To n
            iadxx(Iads(j))

            a(i, Iadx) = aIn(j)

            B(i, Iadx) = bIn(j)
        Next j

        ' Ng comes from the first component whose id is in 144..149, where 144 gives 1 and 149
        ' gives 6; any later group id in the same record is ignored.
        For k = 1 To n

            If Iads(k) = 144 Then
                Ng = 1
                Exit For
            ElseIf Iads(k) = 145 Then
                Ng = 2
                Exit For
            ElseIf Iads(k) = 146 Then
                Ng = 3
                Exit For
            ElseIf Iads(k) = 147 Then
                Ng = 4
                Exit For
            ElseIf Iads(k) = 148 Then
                Ng = 5
                Exit For
            ElseIf Iads(k) = 149 Then
                Ng = 6
                Exit For
            End If

        Next k


        mNrxcl(Ng) = mNrxcl(Ng) + 1

        mIdrxcl(mNrxcl(Ng), Ng) = mtot
        mGkcl(mNrxcl(Ng), Ng) = sGk
        mSpczcl(mNrxcl(Ng), Ng) = Phgz

        For j = 1 To n

            If Iads(j) >= GAU_Idclf And Iads(j) <= GAU_Idcll Then
                mBligand(mNrxcl(Ng), Ng) = bIn(j)
            ElseIf Iads(j) <> 2 Then

                ' Keeping distinct ids per group in first-seen order fixes each component's Stoica
                ' column across all rows. For example, rows {144, 330} then {144, 330, 1} give 330
                ' column 1 and give 1 column 2.
                If nacid(Ng) = 0 Then

                    nacid(Ng) = 1
                    mIdxcl(nacid(Ng), Ng) = Iads(j)

                Else

                    listed = "N"

                    For ik = 1 To nacid(Ng)

                        If Iads(j) = mIdxcl(ik, Ng) Then listed = "Y"

                    Next ik

                    If listed = "N" Then
                        nacid(Ng) = nacid(Ng) + 1
                        mIdxcl(nacid(Ng), Ng) = Iads(j)
                    End If

                End If

                For ik = 1 To nacid(Ng)

                    If Iads(j) = mIdxcl(ik, Ng) Then
                        Stoica(mNrxcl(Ng), ik, Ng) = aIn(j)
                    End If

                Next ik

                ' mSigma is taken from sDh of a two-component record that contains id 330. Dh(i)
                ' is then zeroed for every accepted record, so sDh is used only here.
                If (Iads(j) = 330) And n = 2 Then mSigma(Ng) = Dh(i)
            End If
        Next j
        Dh(i) = 0.0#

        GoTo L100

L101:   FileClose(14)

        ' Builds the sparse index that GAU_composit walks. A row whose Stoica columns are {2, 0,
        ' -1} gets mJmaxcl = 2 and mJptacl = 1, 3.
        For Ng = 1 To 6

            For nr = 1 To mNrxcl(Ng)
                mJmaxcl(nr, Ng) = 0
                For j = 1 To nacid(Ng)

                    If Math.Abs(Stoica(nr, j, Ng)) > 0 Then
                        mJmaxcl(nr, Ng) = mJmaxcl(nr, Ng) + 1
                        mJptacl(nr, mJmaxcl(nr, Ng), Ng) = j
                    End If
                Next j
            Next nr
        Next Ng

        Nn(2) = i - ij

        i = Nn(1) + Nn(2)
    End Sub


    ''' <summary>
    ''' For each group present, T gets amount × mTotacid(m) / 1e6, with mPocmg for the group whose
    ''' id is mIdxPOC and mDocmg for the others. V does not depend on m, so in VARIABLE mode
    ''' GAU_Domr ends as the summed totals divided by V. Example: mDocmg = 5 and mTotacid = 2000
    ''' give 0.01, and with mPrcntc = 50 and mMolwt = 1000, V = 1e-5 and GAU_Domr gains 1000.
    ''' </summary>
    Sub GAU_domprep()

        Dim m As Integer

        Dim mtactot As Integer

        Dim V As Double

        GAU_Domr = 0.0#

        For m = 1 To 6

            mtactot = GAU_Idclf + m - 1

            iadxx(mtactot)

            If Iadx <> 0 Then

                If (GAU_Idclf + m - 1) <> mIdxPOC Then

                    mCs = mDocmg * mTotacid(m) / 1000000.0#

                Else

                    mCs = mPocmg * mTotacid(m) / 1000000.0#

                End If

                If GAU_Domchrg = "VARIABLE" Then

                    V = mDocmg / (10.0! * mPrcntc * mMolwt)

                    GAU_Domr = GAU_Domr + (mCs / V)

                End If

                T(Iadx) = mCs

            End If

        Next m

    End Sub

    ''' <summary>
    ''' Each group row gets Spcz = mSpczcl + mBligand × Spcz(k), where k is the row of the group's
    ''' own id. In VARIABLE mode Spcz(k) is first set to -GAU_Domr + (GAU_Domr - 1) × spczSum / mCs,
    ''' where spczSum is the C-weighted sum of mSpczcl and mCs is the summed totals. Example:
    ''' GAU_Domr = 3, spczSum = 0.002 and mCs = 0.01 give -2.6, so mSpczcl = 1 with mBligand = 2
    ''' gives -4.2.
    ''' </summary>
    Sub GAU_cligz()

        Dim spczSum As Single

        Dim m As Integer, Nj As Integer

        Dim ix As Integer, i As Integer, k As Integer, ml As Integer

        Dim sitecharge As Double

        If GAU_Domchrg = "VARIABLE" Then

            spczSum = 0.0#

            For m = 1 To 6

                ml = GAU_Idclf + m - 1

                iadxx(ml)

                i = Iadx

                If i <> 0 Then

                    For Nj = 1 To mNrxcl(m)

                        iadyy(mIdrxcl(Nj, m))

                        ix = Iady

                        spczSum = spczSum + (mSpczcl(Nj, m) * C(ix))

                    Next Nj

                End If

            Next m

            mCs = 0.0#

            For m = 1 To 6

                ml = GAU_Idclf + m - 1

                iadxx(ml)

                i = Iadx

                If i <> 0 Then mCs = mCs + T(i)

            Next m

            sitecharge = (GAU_Domr * -1.0!) + ((GAU_Domr - 1.0!) * spczSum / mCs)

            For m = 1 To 6

                ml = GAU_Idclf + m - 1

                iadxx(ml)

                i = Iadx

                ml = GAU_Idclf + m - 1

                iadyy(ml)

                k = Iady

                If i <> 0 Then Spcz(k) = sitecharge

            Next m

        End If

        ' ix is copied before the second iadyy call because that call overwrites Iady.
        For m = 1 To 6

            ml = GAU_Idclf + m - 1

            iadxx(ml)

            i = Iadx

            If i <> 0 Then

                For Nj = 1 To mNrxcl(m)

                    iadyy(mIdrxcl(Nj, m))

                    ix = Iady

                    ml = GAU_Idclf + m - 1

                    iadyy(ml)

                    k = Iady

                    Spcz(ix) = mSpczcl(Nj, m) + (mBligand(Nj, m) * Spcz(k))

                Next Nj
            End If
        Next m
    End Sub


    ''' <summary>
    ''' Uses the Davies form: Gamma = -Aa·Spcz²·(√Xmu/(1+√Xmu) - 0.3·Xmu) for rows whose Idy is in
    ''' 144..149 or 1440000..1499999, and other rows keep their Gamma. Example: Xmu = 0.01, Aa =
    ''' 0.51 and Spcz = -2 give about -0.179.
    ''' </summary>
    Sub GAU_clmact()


        Dim f As Double

        Dim Daviesterm As Double

        Dim itmx As Integer, i As Integer, ir As Integer, irmax As Integer

        itmx = Nn(1) + Nn(2)

        ir = 1440000

        irmax = 1499999

        f = Math.Sqrt(Xmu)

        Daviesterm = f / (1 + f) - 0.3 * Xmu
        For i = 1 To itmx

            If (Idy(i) >= GAU_Idclf And Idy(i) <= GAU_Idcll) Or (Idy(i) >= ir And Idy(i) <= irmax) Then Gamma(i) = -Aa * Spcz(i) * Spcz(i) * Daviesterm

        Next i

    End Sub

    ''' <summary>
    ''' ipta and iterm1 come from the last column with a positive B and a group id in Idx, and Ijs
    ''' is the species' row in that group. vlig gets log10 of the quadrature sum. Gamma is read as
    ''' last set, which includes GAU_clmact's values.
    ''' </summary>
    Sub GAU_composit(ByRef iy As Integer, ByRef vlig As Double)

        Dim i As Integer

        ' these are several variables needed to prepare gauss-hermite polynomial
        ' calculation
        Dim qk As Double, GKsum As Double, Ijs As Integer, Ijj As Integer
        Dim ji As Integer
        Dim isum As Double, ipta As Integer, Ik As Integer, Jx As Integer, D1 As Integer, Jy As Integer, Jz As Integer, ijp As Integer
        Dim ix As Integer, xp1 As Double, qkc(14) As Double

        Dim G(32) As Double, S(32) As Double, epsg(32) As Double

        Dim w(32) As Double, l(14) As Double, Twosqr As Double, Sqrtpi As Double, D2 As Integer
        Dim iterm1 As Integer, Npoints As Integer

        '*******************************
        ' prepare of classic gauss-hermite integration
        ' hermite polynomial root and weight. This normalization
        ' is used to give a weight function exp(-x^2).
        ' Taken from Abromowitz Tables.
        '*******************************
        G(1) = 7.12581390983073
        G(2) = 6.40949814926966
        G(3) = 5.81222594951591
        G(4) = 5.27555098651588
        G(5) = 4.7771645035026
        G(6) = 4.3055479533512
        G(7) = 3.85375548547144
        G(8) = 3.41716749281857
        G(9) = 2.99249082500237
        G(10) = 2.57724953773232
        G(11) = 2.16949918360611
        G(12) = 1.7676541094632
        G(13) = 1.37037641095287
        G(14) = 0.976500463589683
        G(15) = 0.584978765435932
        G(16) = 0.194840741569399
        G(17) = -0.194840741569399
        G(18) = -0.584978765435932
        G(19) = -0.976500463589683
        G(20) = -1.37037641095287
        G(21) = -1.7676541094632
        G(22) = -2.16949918360611
        G(23) = -2.57724953773232
        G(24) = -2.99249082500237
        G(25) = -3.41716749281857
        G(26) = -3.85375548547144
        G(27) = -4.3055479533512
        G(28) = -4.7771645035026
        G(29) = -5.27555098651588
        G(30) = -5.81222594951591
        G(31) = -6.40949814926966
        G(32) = -7.12581390983073

        S(1) = 7.31067642738406E-23

        S(2) = 9.2317365365182E-19

        S(3) = 1.19734401709285E-15

        S(4) = 4.21501021132641E-13

        S(5) = 5.93329146339668E-11

        S(6) = 4.09883216477088E-09

        S(7) = 1.57416779254559E-07

        S(8) = 3.65058512956237E-06

        S(9) = 5.41658406181999E-05

        S(10) = 0.000536268365527972

        S(11) = 0.00365489032665443

        S(12) = 0.0175534288315734

        S(13) = 0.0604581309559126

        S(14) = 0.151269734076642

        S(15) = 0.27745814230253

        S(16) = 0.375238352592802

        S(17) = 0.375238352592802

        S(18) = 0.27745814230253

        S(19) = 0.151269734076642

        S(20) = 0.0604581309559126

        S(21) = 0.0175534288315734

        S(22) = 0.00365489032665443

        S(23) = 0.000536268365527972

        S(24) = 5.41658406181999E-05

        S(25) = 3.65058512956237E-06

        S(26) = 1.57416779254559E-07

        S(27) = 4.09883216477088E-09

        S(28) = 5.93329146339668E-11

        S(29) = 4.21501021132641E-13

        S(30) = 1.19734401709285E-15

        S(31) = 9.2317365365182E-19

        S(32) = 7.31067642738406E-23

        ' The weights in S are mirrored and sum to about Sqrtpi, so dividing by Sqrtpi below makes
        ' them sum to 1.
        Npoints = 32

        ' 4 * Atan(1) is pi, so Sqrtpi holds sqrt(pi), about 1.7725.
        Sqrtpi = Math.Sqrt(4.0# * Math.Atan(1.0#))

        Twosqr = Math.Sqrt(2.0#)

        For i = 1 To Nnn

            If B(iy, i) > 0.0# And Idx(i) >= GAU_Idclf And Idx(i) <= GAU_Idcll Then
                iterm1 = i
                If Idx(i) = 144 Then ipta = 1
                If Idx(i) = 145 Then ipta = 2
                If Idx(i) = 146 Then ipta = 3
                If Idx(i) = 147 Then ipta = 4
                If Idx(i) = 148 Then ipta = 5
                If Idx(i) = 149 Then ipta = 6
            End If
        Next i

        For D2 = 1 To mNrxcl(ipta)
            If (Idy(iy) = mIdrxcl(D2, ipta)) Then Ijs = D2
        Next D2

        ' l is mGkcl - Gamma(species) + Gamma(group component). Then qkc = 10^(l + Σ Stoica·(Gc +
        ' Gamma)) over the nonzero columns. Example: l = 2.6 with one column of Stoica 1 and Gc +
        ' Gamma = -5 gives 10^-2.4 ≈ 0.00398.
        For D1 = 1 To mNrxcl(ipta)
            iadyy(mIdrxcl(D1, ipta))
            ix = Iady
            iadyy(Idx(iterm1))
            Ijj = Iady
            l(D1) = mGkcl(D1, ipta) - Gamma(ix) + Gamma(Ijj)
        Next D1

        For D1 = 1 To mNrxcl(ipta)
            qk = l(D1)
            For ji = 1 To mJmaxcl(D1, ipta)
                Jx = mJptacl(D1, ji, ipta)
                iadyy(mIdxcl(Jx, ipta))
                Jy = Iady
                qk = qk + (Stoica(D1, Jx, ipta) * (Gc(Jy) + Gamma(Jy)))
            Next ji
            qkc(D1) = 10.0# ^ qk
        Next D1

        isum = 0.0#

        ' Term x is qkc(Ijs)·T·S(x)/√π divided by 10^(-mSigma·√2·G(x)) + Σ mBligand·qkc. The √2
        ' turns the exp(-x²) weight into a standard normal, so mSigma is the spread of that log10
        ' term. With mSigma = 0, isum = qkc(Ijs)·T / (1 + Σ mBligand·qkc); for example 0.004, T =
        ' 0.01 and one row with mBligand = 1 give 3.98e-5, so vlig ≈ -4.40.
        For ix = 1 To Npoints

            w(ix) = qkc(Ijs) * T(iterm1) / Sqrtpi

            epsg(ix) = 1.0# / (10.0# ^ (mSigma(ipta) * Twosqr * G(ix)))

            For D1 = 1 To mNrxcl(ipta)

                epsg(ix) = epsg(ix) + (mBligand(D1, ipta) * qkc(D1))

            Next D1

            w(ix) = w(ix) * S(ix)

            isum = isum + (w(ix) / epsg(ix))

        Next ix

        ' GKsum equals xp1·isum, so GKsum / xp1 below is isum again. The 1e-80 scale on the
        ' product of the 32 denominators matters only to the D0min test.
        xp1 = epsg(1) / (10.0# ^ 80.0#)

        For ix = 2 To Npoints

            xp1 = xp1 * epsg(ix)

        Next ix

        GKsum = 0.0#

        For ix = 1 To Npoints

            GKsum = GKsum + (w(ix) * xp1 / epsg(ix))

        Next ix

        ' For each pair of nonzero columns Ik and Jz, Z(column of Ik, column of Jz) gains
        ' Stoica(Ik)·Stoica(Jz)·isum / (C·10^Gamma) of Jz. The term is 0 when that C is not above
        ' R0min or xp1 is not above D0min.
        For Jx = 1 To mJmaxcl(Ijs, ipta)
            Ik = mJptacl(Ijs, Jx, ipta)
            iadxx(mIdxcl(Ik, ipta))
            D2 = Iadx
            For D1 = 1 To mJmaxcl(Ijs, ipta)
                Jz = mJptacl(Ijs, D1, ipta)
                iadxx(mIdxcl(Jz, ipta))
                ijp = Iadx
                iadyy(mIdxcl(Jz, ipta))
                Jy = Iady
                If C(Jy) > R0min And xp1 > D0min Then
                    qk = Stoica(Ijs, Jz, ipta) * GKsum / (C(Jy) * (10.0# ^ Gamma(Jy))) / xp1
                Else
                    qk = 0.0#
                End If
                Z(D2, ijp) = Z(D2, ijp) + (qk * Stoica(Ijs, Ik, ipta))
            Next D1
        Next Jx

        ' A zero isum, as from a zero T, makes Math.Log10 return negative infinity.
        vlig = Math.Log10(isum)

    End Sub

End Module
