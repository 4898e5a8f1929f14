Option Strict Off
Option Explicit On

Imports System.Math

Partial Module modMaindrive

#Region "Intitialisations"

    Public Sub switcher(ByRef iss As Integer, ByRef l As Integer, ByRef ltype As Integer)

        'iss=indexnumer identifyer ltype
        'l=actual position at system vector of your choice, ltype=preferred position at system vector
        'Program searches in actual SC on row iss and returns the position of ltype

        If Sentfromprocedure = "dissolv2" Then  'Activity calculation
            ' For dissolv2 the caller's arguments are overridden, so Imin is always moved from
            ' block 4 to block 5.
            l = 4 : ltype = 5
            iss = Imin
        End If

        'No switch is necessary
        If l = ltype Then Exit Sub

        'Switch species. Describe direction of loop, ist is the first index element
        Dim ist As Integer = 1
        Dim is0 As Integer = 0

        For i As Integer = 1 To l
            is0 += Nn(i)
        Next

        'Switch to be done from l to ltype:
        'When moving backwards (ltype<=l) the direction of the loop must be negative.
        If ltype <= l Then
            ist = -1
            ' Going backwards starts from the first row of block l instead of its last. Example:
            ' Nn = 3,2,4 with l=3 and ltype=2 gives 9 - 4 + 1 = 6.
            is0 = is0 - Nn(l) + 1
        End If

        ' The counts are changed before the loop because the loop uses Nn(sc) of the blocks
        ' already resized to step is0.
        Nn(l) = Nn(l) - 1 'The array should be filled with one cell less
        Nn(ltype) += 1    'Index number ltype should be filled

        'First species are removed then they are added again at the end of the SC
        Dim sc As Integer = l
        ' Each pass swaps the moving row with the boundary row of the next block, so it skips
        ' whole blocks without reordering them. Example: Nn = 3,2,4 with l=2 and ltype=3 gives is0
        ' = 5; after the counts change, one swap puts the species in row 5, which is now the first
        ' row of block 3. iss is ByRef and ends holding the new row.
        Do Until sc = ltype
            exrow(iss, is0) 'Switching: rows1 and 2
            sc += ist       'Move towards lower priority SC
            iss = is0       'Index number iss should be the last SC as far as is filled or lower
            is0 += Nn(sc) * ist 'Position to be included species (at the beginning or end of SC
        Loop

    End Sub

    Public Sub exrow(ByRef ex0 As Integer, ByRef ex1 As Integer) 'Switches 2 rows in the set of matrices

        'Switch id numbers
        Dim ise As Integer
        ise = Idy(ex0) : Idy(ex0) = Idy(ex1) : Idy(ex1) = ise

        'Switch components, stochiometric coefficients and mass action constants
        Dim rvar As Double
        Dim s As String
        Dim i As Integer

        For i = 1 To Nnn
            rvar = a(ex0, i) : a(ex0, i) = a(ex1, i) : a(ex1, i) = rvar
            rvar = B(ex0, i) : B(ex0, i) = B(ex1, i) : B(ex1, i) = rvar
        Next

        rvar = Gk(ex0) : Gk(ex0) = Gk(ex1) : Gk(ex1) = rvar
        rvar = Aqflag(ex0) : Aqflag(ex0) = Aqflag(ex1) : Aqflag(ex1) = rvar
        rvar = Aqflag2(ex0) : Aqflag2(ex0) = Aqflag2(ex1) : Aqflag2(ex1) = rvar
        rvar = Gk_Orig(ex0) : Gk_Orig(ex0) = Gk_Orig(ex1) : Gk_Orig(ex1) = rvar
        ' Gk_Orig2 is swapped only when finite adsorption is on.
        If SC_AdsorptionFiniteOption Then rvar = Gk_Orig2(ex0) : Gk_Orig2(ex0) = Gk_Orig2(ex1) : Gk_Orig2(ex1) = rvar

        'Switch A-and B-dot value
        rvar = Dha(ex0) : Dha(ex0) = Dha(ex1) : Dha(ex1) = rvar
        rvar = Dhb(ex0) : Dhb(ex0) = Dhb(ex1) : Dhb(ex1) = rvar

        'Switch charge
        rvar = Spcz(ex0) : Spcz(ex0) = Spcz(ex1) : Spcz(ex1) = rvar

        'Switch dielectric constants
        rvar = Dh(ex0) : Dh(ex0) = Dh(ex1) : Dh(ex1) = rvar

        'Switch names of species
        s = Namn(ex0) : Namn(ex0) = Namn(ex1) : Namn(ex1) = s

        'Switch maximum free surface complexation constants
        rvar = Maxgk(ex0) : Maxgk(ex0) = Maxgk(ex1) : Maxgk(ex1) = rvar

        'Switch constants for modelling of electrostatic effects within the Stern layer
        rvar = Gamma(ex0) : Gamma(ex0) = Gamma(ex1) : Gamma(ex1) = rvar
        rvar = C(ex0) : C(ex0) = C(ex1) : C(ex1) = rvar

        'Exchange for isotherm model parameters
        rvar = Alkfct(ex0) : Alkfct(ex0) = Alkfct(ex1) : Alkfct(ex1) = rvar
        ' The isotherm parameters move with the row only for calls made from intype.
        If Not mCalledfromintype Then Exit Sub

        If Isomodeltype = "Langmuir-Freundlich" Or Isomodeltype = "NICA" Or Isomodeltype = "Temkin" Or Isooption = "Total dissolved" Or Isooption = "Activity" Or Idom = 6 Then
            rvar = Iso_ncomp(ex0) : Iso_ncomp(ex0) = Iso_ncomp(ex1) : Iso_ncomp(ex1) = rvar
            rvar = Iso_logk(ex0) : Iso_logk(ex0) = Iso_logk(ex1) : Iso_logk(ex1) = rvar
            rvar = Iso_id1(ex0) : Iso_id1(ex0) = Iso_id1(ex1) : Iso_id1(ex1) = rvar
            rvar = Iso_id2(ex0) : Iso_id2(ex0) = Iso_id2(ex1) : Iso_id2(ex1) = rvar
            rvar = Iso_Expm(ex0) : Iso_Expm(ex0) = Iso_Expm(ex1) : Iso_Expm(ex1) = rvar
        End If

    End Sub

    Public Sub dupcmp(ByRef i As Integer, ByRef idnew As Integer)

        'Dupcmp facilititates the addition of a complexed species 
        'to the matrices. dupcmp is invoked when a species has precipitated
        'and thus has become a component. The complexed species must then be
        'added to the list of dependent species by their dissociation


        'i=index number of component at matrix
        'idnew=Index number of new component 

        'The contents of the component are duplicated at the first row free of component
        Dim inrow As Integer
        ' The copy goes into the first row after all six blocks. That row must exist in the
        ' arrays.
        inrow = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1
        Idy(inrow) = idnew
        Dim j As Integer
        For j = 1 To Nnn
            a(inrow, j) = a(i, j)
            B(inrow, j) = B(i, j)
        Next
        ' The copied row is the component itself, so its logK is 0.
        Gk(inrow) = 0.0
        Gk_Orig(inrow) = Gk(inrow)
        Dha(inrow) = Dha(i)
        Dhb(inrow) = Dhb(i)
        Spcz(inrow) = Spcz(i)
        Dh(inrow) = Dh(i)
        Namn(inrow) = Namn(i)
        Maxgk(inrow) = Maxgk(i)
        Gamma(inrow) = Gamma(i)
        C(inrow) = C(i)

        'The new component is now guide towards his new position

        'Row to be exchanged with duplicated component: irow
        'irow-1 = last row of list of components
        Dim irow As Integer = Nn(1) + 1
        ' irowf equals inrow - 1, so swapping each row with inrow in turn rotates the copy up to
        ' row Nn(1)+1. The rows it passes keep their order and each moves down one. Example:
        ' Nn(1)=2 and inrow=6 give the swaps 3-6, 4-6 and 5-6.
        Dim irowf As Integer = irow + inrow - Nn(1) - 2

        Dim m As Integer
        For m = irow To irowf
            exrow(m, inrow)
        Next
        'Increase number of components by one
        Nn(1) = Nn(1) + 1
    End Sub

    Public Sub prep()

        Dim ix2, ix1 As Integer

        Dim i, j, k As Integer
        Dim rvar1 As Single
        Dim lx1 As Integer
        Dim varp As Double
        Dim pix As Double
        Dim tref As Single
        Dim tcrit, tcub, rho1, rho2, rho3, rho4, sqrho As Single
        Dim diel As Double
        Dim rowx1, [is] As Integer
        Dim sum, sum1 As Double
        Dim rconv As Double
        Dim keyword As Object

        Dim lForReading As Boolean

        Dim lDatain1, lDatain2, lDatain3, lDatain4 As Double
        Dim lDatain5, lDatain6, lDatain7 As Double
        Dim ltxt1, ltxt2 As String

        'Number of components
        ix2 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        ReDim mGkold(ix2)

        'The default Gkh is substracted from the database logK values such that they can be changed if necessary
        ix1 = Nn(1) + 1
        For i = ix1 To ix2
            ltxt1 = Namn(i)
            mGkold(i) = Gk(i)
            Gk(i) = Gk(i) - Dh(i) * Vh
            If Idom = 6 Then Gk_Orig(i) = Gk_Orig(i) - Dh(i) * Vh
        Next

        'AQFLAG2 has been introduced (20101207)
        rvar1 = CSng(Tempk - 273.16)
        For i = 1 To ix2
            ' Rows already set to 2 are kept for both humic models.
            If (Idom = 5 Or Idom = 6) And ((Aqflag2(i) = 2)) Then Continue For
            'As long as Aqflag2 is not set in according with Aqflag, this sub will alter Aqflag2 values
            Dim ll As Integer
            'For Structure and binding sites
            If (Idom = 5) And ((Idy(i) >= 1701 And Idy(i) <= 2299) Or Idy(i) >= 17010000) Then
                ' The first two digits minus 11 give the state index. Example: 1701 or 17010000
                ' gives 17 - 11 = 6, and 2299 gives 11. This is the same 6 to 11 range as the Idom
                ' = 6 mapping below.
                ll = CInt(Left(Trim(Str(Idy(i))), 2)) - 11
                If SHM_HFAstate(ll) = "Solid" Then Aqflag2(i) = 1 Else Aqflag2(i) = 0


                'For Mastermodel for humic acids
            ElseIf Idom = 6 And ((Idy(i) >= 1341 And Idy(i) <= 1364) Or (Idy(i) >= 13410000 And Idy(i) <= 13649999)) Then
                ll = CInt(Left(Trim(Str(Idy(i))), 4))

                If ll = 1341 Or ll = 1342 Then ll = 6
                If ll = 1343 Or ll = 1344 Then ll = 7
                If ll = 1351 Or ll = 1352 Then ll = 8
                If ll = 1353 Or ll = 1354 Then ll = 9
                If ll = 1361 Or ll = 1362 Then ll = 10
                If ll = 1363 Or ll = 1364 Then ll = 11

                If SHM_HFAstate(ll) = "Solid" Then Aqflag2(i) = 1 Else Aqflag2(i) = 0

                'For Generic DOM
            ElseIf Idy(i) >= 1270000 And Idy(i) <= 1299999 Then
                Continue For

            ElseIf Idy(i) >= 16010000 And Idy(i) <= 16999999 Or (Idy(i) >= 13010000 And Idy(i) <= 13399999) Then
                Aqflag2(i) = 1
                'All adsorbed species are changed with respect to some FALGS 
            ElseIf Right(Namn(i), 1) = "D" And Not (Idom = 6) Then
                Aqflag2(i) = 1
            ElseIf Right(Namn(i), 4) = "D(s)" Then
                Aqflag2(i) = 1
            ElseIf Idy(i) >= 9990000 And Idy(i) <= 9999999 Then
                Aqflag2(i) = 1
            Else
                Aqflag2(i) = 0
            End If

        Next

        j = 0 : k = 0

#Region "Write and Read of logK values at new temperature"
        'Reading alternative logK values from umint.dat
        'number of records should be the same!

        Dim isx As Integer
        'Added in 20080720
        Input(7, keyword)
        If keyword = "Power functions to equilibrium constants for Visual MINTEQ" Then
            Input(7, isx)
            lForReading = True
        Else
            ' Without the header line the first token read is already the first isx. That is why k
            ' = 0 skips reading it again.
            isx = keyword
            lForReading = False
        End If

        While True
            If k = 0 And Not lForReading Then
                Input(7, lDatain2) 'linp
                Input(7, lDatain5) 'nl0x
                Input(7, lDatain1) 'a
                Input(7, lDatain6) 'b
                Input(7, lDatain7) 'd
                Input(7, lDatain3) 'e
                Input(7, lDatain4) 'f
            ElseIf k = 0 And lForReading Then
                Input(7, ltxt1)
                Input(7, lDatain2) 'linp
                Input(7, lDatain5) 'nl0x
                Input(7, lDatain1) 'a
                Input(7, lDatain6) 'b
                Input(7, lDatain7) 'd
                Input(7, lDatain3) 'e
                Input(7, lDatain4) 'f
                Input(7, ltxt2)
            ElseIf k = 1 And Not lForReading Then
                Input(7, isx) 'isx
                Input(7, lDatain2) 'linp
                Input(7, lDatain5) 'nl0x
                Input(7, lDatain1) 'a
                Input(7, lDatain6) 'b
                Input(7, lDatain7) 'd
                Input(7, lDatain3) 'e
                Input(7, lDatain4) 'f
            Else
                Input(7, isx) 'isx 
                Input(7, ltxt1)
                Input(7, lDatain2) 'linp
                Input(7, lDatain5) 'nl0x
                Input(7, lDatain1) 'a
                Input(7, lDatain6) 'b
                Input(7, lDatain7) 'd
                Input(7, lDatain3) 'e
                Input(7, lDatain4) 'f
                Input(7, ltxt2)
            End If
            k = 1
            If isx = 0 Then j = j + 1
            ' The second record with isx = 0 ends the list. Unit 7 is rewound to its start.
            If j = 2 Then Seek(7, 1) : Exit While

            iadyy(isx)
            lx1 = Iady
            If lx1 = 0 Then Continue While
            If Maxgk(lx1) = 1 Then Continue While
            tref = 298.16F
            sum1 = lDatain2 + lDatain5 * tref + lDatain1 / tref + lDatain6 * Log10(tref) + lDatain7 * tref * tref + lDatain3 / (tref * tref) + lDatain4 / Sqrt(tref)
            sum = lDatain2 + lDatain5 * Tempk + lDatain1 / Tempk + lDatain6 * Log10(Tempk) + lDatain7 * Tempk * Tempk + lDatain3 / (Tempk * Tempk) + lDatain4 / Sqrt(Tempk)
            varp = sum - sum1
            ' The correction is added to the logK saved before the Dh*Vh subtraction. At Tempk =
            ' 298.16 the difference is 0 and Gk returns to mGkold. Rows that are not found, or
            ' have Maxgk = 1, keep the adjusted value.
            Gk(lx1) = mGkold(lx1) + varp
        End While
#End Region

#Region "Allocation of the Debye-Huckel constants"
        'Allocates values A and B
        tcrit = CSng(374.11 - rvar1)
        tcub = CSng(tcrit ^ (1 / 3))
        rho1 = CSng(1 + 0.1342489 * tcub - 0.003946263 * tcrit)
        rho2 = CSng(3.1975 - 0.3151548 * tcub - 0.001203374 * tcrit)
        rho3 = CSng(7.48908E-13 * tcrit ^ 4)
        rho4 = rho2 + rho3
        sqrho = CSng(Sqrt(rho1 / rho4))

        If Tempk < 373.16 Then
            'TEMPERATURE BETWEEN 273 AND 373 KELVIN
            diel = 87.74 - rvar1 * (rvar1 * (0.00000141 * rvar1 - 0.0009398) + 0.4008)
        Else
            diel = 5321 / Tempk + 233.76 - Tempk * (Tempk * (0.000000829 * Tempk - 0.001417) + 0.9297)
        End If

        ' 8.314 is the gas constant in J/(mol K).
        SC_Ee = Sqrt(8 * diel * SC_E0 * Rj * Tempk)
        SC_Eep = Sqrt(0.004 * diel * SC_E0 * Rj * Tempk)
        SC_Ere0 = CSng(diel * SC_E0)
        ' SC_Ee, SC_Eep and SC_Ere0 need the plain diel, so they must be computed before diel is
        ' replaced by sqrt(diel*T).
        diel = Sqrt(diel * Tempk)
        ' Aa is proportional to (diel*T)^-1.5 and Bb to (diel*T)^-0.5. At 25 °C this gives about
        ' 0.511 and 0.329.
        Aa = 1824600.0 * sqrho / diel ^ 3
        Bb = 50.29 * sqrho / diel
#End Region


#Region "Computing Charge Balance"
        'COMPUTING CHARGE BALANCE
        ix2 = Nnn
        pix = 0.0
        For i = 1 To ix2
            If Idx(i) >= 1601 And Idx(i) <= 2299 Then       'Excludes all Homg and Heterog binding
                Continue For
            ElseIf Idx(i) >= GAU_Idclf And Idx(i) <= GAU_Idcll Then     'Excludes all DOC-electrons
                Continue For
            Else
                pix = pix + T(i)                            'All other cases: compute total charge
            End If
        Next

        ix2 = Nn(1) + Nn(2) + 1
        rowx1 = Nn(1) + Nn(2) + Nn(3)
        If rowx1 >= ix2 Then
            For i = ix2 To rowx1
                For [is] = 1 To Nnn
                    If Idx([is]) = Idy(i) Then
                        ' A value of Gx that is not zero counts as preset and is kept. Only zero
                        ' values get -Gk as their starting guess.
                        If Math.Abs(Gx([is])) < D0min Then Gx([is]) = -Gk(i) : X([is]) = 10 ^ Gx([is])
                    End If
                Next
            Next
        End If

        If Idom > 0 And Idom < 4.5 Then Call GAU_domprep()


        'INPUT OF ISOTHERM MODEL PARAMETERS FROM DATABASE (20081219)
        If Isodatabase <> "" And (Isooption = "Total dissolved" Or Isooption = "Activity") Then
            'If the unit is in adsorbed amount per liter 
            If Iso_Nunit = "mmol / l" Or Iso_Nunit = "mmol / kg" Or Iso_Nunit = "mg / l" Or Iso_Nunit = "mg / kg" Then
                rconv = 0.001
                'And if the database parameters refer to mass of the solid, convert the unit to the mass of solution 
                If Iso_Nunit = "mmol / kg" Or Iso_Nunit = "mg / kg" Then rconv = rconv / Iso_LSrat
            ElseIf Iso_Nunit = "mol / kg" Or Iso_Nunit = "g / kg" Then
                rconv = 1 / Iso_LSrat
            ElseIf Iso_Nunit = "mol / l" Or Iso_Nunit = "g / l" Then
                rconv = 1
            ElseIf Iso_Nunit = "micromol / l" Or Iso_Nunit = "micromol / kg" Or Iso_Nunit = "ug / kg" Or Iso_Nunit = "ug / l" Then
                rconv = 0.000001
                If Iso_Nunit = "micromol / kg" Or Iso_Nunit = "ug / kg" Then rconv = rconv / Iso_LSrat
            End If

            For i = 1 To Iso_elcount
                If Iso_Nunit = "mg / l" Or Iso_Nunit = "ug / l" Or Iso_Nunit = "mg / kg" Or Iso_Nunit = "g / l" Or Iso_Nunit = "ug / kg" Or Iso_Nunit = "g / kg" Then
                    ' Mass units are also divided by the formula weight to give moles. Example:
                    ' mg/kg with Iso_LSrat 10 and a weight of 63.5 gives 0.001/10/63.5, about
                    ' 1.57E-6.
                    Iso_unitconv(i) = rconv / mIsogfw(i)
                Else
                    Iso_unitconv(i) = rconv
                End If
            Next
        End If


        '  30 Percentage charge imbalance without this species part.
        pix = 0.0
        sum = 0.0
        sum1 = 0.0
        For i = 1 To Nnn
            iadyy(Idx(i))
            lx1 = Iady
            If Spcz(lx1) > 0.0 Then
                pix = pix + Spcz(lx1) * T(i)
            Else
                sum = sum - Spcz(lx1) * T(i)
            End If
            sum1 = sum1 + T(i) * Spcz(lx1) * Spcz(lx1)
        Next

        sum1 = 0.5 * sum1
        rvar1 = 0.0

        sum1 = pix + sum
        ' The imbalance is |negative - positive| / (negative + positive). Example: 0.012 positive
        ' and 0.008 negative give 20 %. A zero total leaves it at 0.
        If Math.Abs(sum1) > D0min Then rvar1 = Math.Abs((sum - pix) / (sum + pix))
        rvar1 = rvar1 * 100
        ' Error 8 is raised only when mIcharg is 0.
        If rvar1 > 30 And mIcharg = 0 Then
            Ierr = 8
            Call Erreur()
        End If
#End Region

    End Sub

    Public Sub nxtprb(ByRef xstop As String)
        Dim lx1, lx2 As Integer 'Added in 20080720

        Dim l2 As Integer = 0

        Fix_mthd = 1

        'In one go several pH values can be simulated
        If Iprob = mNprob Then
            If DI_Diagram Then   'check is added (20100428)
                ' Unit 11 is closed only when the last diagram point has been run.
                If mDprob = mDI_Nopoints Then
                    xstop = "y"
                    FileClose(11)
                    Exit Sub
                Else
                    mDprob = mDprob + 1
                    Iprob = 1
                    l2 = 1
                End If
            Else
                xstop = "y"
                Exit Sub
            End If
        End If

        ' Each problem starts with a fresh iteration count and convergence factor.
        Iter = 0 : Cnv_fact = 10.0

        ' After the diagram moves on to its next point, Iprob has already been reset to 1 and must
        ' not be incremented.
        If l2 = 0 Then Iprob = Iprob + 1

        If Iprob = 2 Then
            If mDet = 1 Then
                Detout = 1
            End If
        End If

        Call Titrate(lx1, lx2, l2)

        If Chargeoption And Nn(4) + Nn(5) > 0 Then
            Chargeoptimized = False
        Else
            SkipChargeopt = False
        End If

        'Added in 20080720
        If DI_Diagram And mDprob >= 2 And Iprob = 1 Then

            FileClose(6)
            ' OpenMode.Output truncates vmint.out, so each diagram point from the second one on
            ' starts an empty output file.
            FileOpen(6, "vmint.out", OpenMode.Output)

            FileOpen(20, "vmint2.out", OpenMode.Input)
            Dim lDefval As Object = Nothing
            Dim li As Integer = 1
            Do
                If EOF(20) Then Exit Do
                Input(20, lDefval)
                li += 1
            Loop While li <= 100
            FileClose(20)
        End If

        ' A stored value of exactly 0 is treated as no entry, so a log value of 0 (activity 1) is
        ' never applied here. The values are logs, so 10^ turns them into activity or pressure.
        If (mUvalue2(Iprob - 1) <> 0.0) And (Right(Namn(lx1), 3) = "(g)") And (mSweep = "ACTIVITY") Then
            Sweepvalue(1) = 10 ^ mUvalue2(Iprob - 1)
            ' LastCO2pressure reads the entry one past Iprob - 1, so mUvalue2 must reach index
            ' mNprob.
            If Iprob = mNprob Then LastCO2pressure = 10 ^ mUvalue2(Iprob)
        End If


    End Sub

#End Region

    ''' <summary>
    ''' This module-level Log10 hides Math.Log10 within the module. Zero gives -Infinity and
    ''' negative input gives NaN.
    ''' </summary>
    Public Function Log10(ByRef U5 As Double) As Double
        Return [Math].Log(U5) / [Math].Log(10.0)
    End Function


End Module
