' Supplies the starting point and the per-iteration corrections for an equilibrium calculation,
' working on module arrays shared by column and row index. guess first calls guess1, which divides
' each column's total by a sum of constant-weighted H+ powers. It then overrides selected redox
' pairs so that the pair's pooled total is split between both members. excol swaps two columns
' across the parallel arrays, and guess and AqTransform both depend on it. solid picks one column
' per dependent row in triangular order, AqTransform eliminates those columns, and pointer
' rebuilds the sparse lists. actvty chains ion_str, act_coef and kcorr so that xmu becomes gamma
' and gamma becomes corrected constants, restored each time from the copy kcorr2 saved.
Option Strict Off
Option Explicit On
''' <summary>
''' mIdypass is filled by idypassfill and read by ion_str, act_coef and SIT_param to decide which
''' rows get an activity correction. act_coef can grow it with ReDim Preserve, and the entries added
''' that way start False.
''' </summary>
Module modGuess

    'Initial guesses, pivoting of the stoichiometric matrix and activity corrections
    Private mIdypass() As Boolean

    ''' <summary>
    ''' Builds the starting iterate in two passes: guess1 sets columns from their own totals and the
    ''' H+ activity, then the loop over the third row block recomputes paired redox columns from
    ''' their pooled totals. A column flagged "n" in Reguess keeps its value, and every column set
    ''' here gets gx = Log10(x) and the flag "r".
    ''' </summary>
    Sub guess()
        '******************************************************************************
        ' guess to furnish the initial iterate
        '******************************************************************************
        Dim found760761 As Boolean
        Dim found761762 As Boolean
        Dim istart As Integer
        Dim iend As Integer
        Dim k As Integer
        Dim j As Integer
        Dim j0 As Integer
        Dim jjf As Integer
        Dim jj0 As Integer
        Dim jpe As Integer
        Dim jcol As Integer
        Dim c1 As Double
        Dim c2 As Double
        Dim c3 As Double
        Dim c4 As Double
        Dim c5 As Double
        Dim c6 As Double
        Dim c7 As Double
        Dim c8 As Double
        Dim c9 As Double
        Dim ctot0 As Double
        Dim c01 As Double
        Dim actwHalternative As Single
        Dim actepeAlternative As Double
        Dim found210211 As Boolean
        Dim found211212 As Boolean

        'Determine the H+ activity used for the guesses
        If fxdph = "y" Then
            actwHalternative = 10 ^ (-systemph)
        Else
            'Get the activity from the parm array
            iadxx(330)
            ' If no column carries id 330 there is no H+ activity to work with, so the whole
            ' routine is skipped, including the guess1 pass.
            If iadx = 0 Then
                GoTo PubEnd
            End If
            actwHalternative = 10 ^ gx(iadx)
        End If
        'Determine the electron activity used for the guesses
        If fxdpe = "y" Then
            ' With a fixed pe the electron activity is 10^-systempe, so systempe 4 gives 1e-4.
            actepeAlternative = 10 ^ -systempe
        Else
            'Get the activity from the parm array
            iadxx(1)
            ' Without a column for id 1 the electron activity stays at its default of zero. The
            ' redox block below only runs when that column exists, and guess1 tests actE before
            ' the one branch that divides by it.
            If iadx <> 0 Then
                actepeAlternative = 10 ^ gx(iadx)
            End If
        End If
        ' These flags record whether the 210/211 and 211/212 reactions were met in the loop,
        ' because the combined three-column guess after the loop needs both.
        found210211 = False
        found211212 = False
        ' guess1 runs first so its single-column values act as defaults; the pair formulas below
        ' replace them only for columns not flagged "n".
        guess1(actepeAlternative, actwHalternative)
        'Denitrification reactions are given an initial guess
        istart = nn(1) + nn(2) + 1
        iend = nn(1) + nn(2) + nn(3)
        ' Scans only the third block of rows, from nn(1)+nn(2)+1 to nn(1)+nn(2)+nn(3), matching
        ' each row's idy against fixed reaction ids.
        For j = istart To iend
            If idy(j) = 3301403 Then
                iadxx(140)
                iadyy(3301403)
                j0 = iadx
                c1 = 10 ^ gk(iady)
                If Reguess(j0) <> "n" Then
                    ' The column for id 140 is set to 1/(c1·aH²) with no total involved. For
                    ' example, gk 20 gives c1 = 1e20, and aH 1e-7 gives aH² = 1e-14, so x = 1/1e6
                    ' = 1e-6.
                    x(j0) = 1 / (c1 * actwHalternative ^ 2)
                    gx(j0) = Log10(x(j0))
                    Reguess(j0) = "r"
                End If
            End If
        Next j
        'Redox couples
        iadxx(1)
        jpe = iadx 'pe
        iadxx(330) 'H+
        ' Every redox formula multiplies powers of both activities, so the pair guesses are made
        ' only when both the pe column and the H+ column exist.
        If Not (jpe = 0) And Not (iadx = 0) Then
            istart = nn(1) + nn(2) + 1
            iend = nn(1) + nn(2) + nn(3)
            For j = istart To iend
                ' Each redox block follows the same steps. It looks up both columns, swaps them so
                ' the first id sits at the lower index, reads the constants, splits the pooled
                ' total over both columns, and derives the first column from the second by the
                ' reaction ratio.
                If idy(j) = 7307320 Then
                    iadxx(730)
                    j0 = iadx
                    iadxx(732)
                    jjf = iadx
                    ' excol moves the ids with the data, so the lookups are repeated to find where
                    ' each id now sits; afterwards j0 is below jjf.
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(730)
                        j0 = iadx
                        iadxx(732)
                        jjf = iadx
                    End If
                    ' iadyy finds the row of each constant, and each coefficient is 10 raised to
                    ' gk of that row, so c1 to c3 are plain values rather than logs.
                    iadyy(7307320)
                    c1 = 10 ^ gk(iady)
                    iadyy(3307320)
                    c2 = 10 ^ gk(iady)
                    iadyy(3307300)
                    c3 = 10 ^ gk(iady)
                    ' The pair's totals are pooled because the formula below spreads the whole
                    ' amount over both columns and the terms of their reactions.
                    ctot0 = t(j0) + t(jjf)
                    ' A pooled total at or below D0min, or a jjf flagged "n", leaves both columns
                    ' as guess1 set them.
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 9) * (actepeAlternative ^ 8) + c3 * c1 * (actwHalternative ^ 10) * _
                                          (actepeAlternative ^ 8) + c2 * actwHalternative)
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            ' j0 follows from jjf by the ratio c1·aH⁹·ape⁸, the same product that
                            ' forms the second denominator term above.
                            x(j0) = c1 * x(jjf) * actwHalternative ^ 9 * actepeAlternative ^ 8
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                If idy(j) = 1820010 Then
                    iadxx(180)
                    j0 = iadx
                    iadxx(182)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(180)
                        j0 = iadx
                        iadxx(182)
                        jjf = iadx
                    End If
                    iadyy(1820010)
                    c1 = 10 ^ gk(iady)
                    iadyy(1823300)
                    c2 = 10 ^ gk(iady)
                    ctot0 = t(j0) + t(jjf)
                    ' Worked case: if c1·aH²·ape is 1 and c2·aH is 1, the denominator is 1+1+1 =
                    ' 3. A pooled total of 3e-4 then gives x(jjf) = 1e-4 and x(j0) = 1·1e-4 =
                    ' 1e-4, and the remaining 1e-4 matches the third denominator term.
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * actwHalternative ^ 2 * actepeAlternative + _
                                          c2 * c1 * actwHalternative ^ 3 * actepeAlternative)
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * actwHalternative ^ 2 * actepeAlternative
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Here the ratio for j0 is c1·ape with no H+ power, while c4 to c7 divide by
                ' rising powers of aH. At low aH those terms dominate the denominator and shrink
                ' x(jjf).
                If idy(j) = 2802810 Then
                    iadxx(280)
                    j0 = iadx
                    iadxx(281)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(280)
                        j0 = iadx
                        iadxx(281)
                        jjf = iadx
                    End If
                    iadyy(2802810)
                    c1 = 10 ^ gk(iady)
                    iadyy(2803300)
                    c2 = 10 ^ gk(iady)
                    iadyy(2803302)
                    c3 = 10 ^ gk(iady)
                    iadyy(2813300)
                    c4 = 10 ^ gk(iady)
                    iadyy(2813301)
                    c5 = 10 ^ gk(iady)
                    iadyy(2813302)
                    c6 = 10 ^ gk(iady)
                    iadyy(2813303)
                    c7 = 10 ^ gk(iady)
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * actepeAlternative + _
                                          c2 * c1 * actepeAlternative / actwHalternative + _
                                          c3 * c1 * actepeAlternative / actwHalternative ^ 2 + _
                                          c4 / actwHalternative + _
                                          c5 / actwHalternative ^ 2 + c6 / actwHalternative ^ 3 + _
                                          c7 / actwHalternative ^ 4)
                        Reguess(jjf) = "r"
                        gx(jjf) = Log10(x(jjf))
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * actepeAlternative
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Terms c4 and c5 divide by aH⁸ times a power of ape, so at small activities they
                ' can make the denominator very large and the guess for jjf very small.
                If idy(j) = 4704710 Then
                    iadxx(470)
                    j0 = iadx
                    iadxx(471)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(470)
                        j0 = iadx
                        iadxx(471)
                        jjf = iadx
                    End If
                    iadyy(4704710)
                    c1 = 10 ^ gk(iady)
                    iadyy(4703300)
                    c2 = 10 ^ gk(iady)
                    iadyy(4700020)
                    c4 = 10 ^ gk(iady)
                    iadyy(4700021)
                    c5 = 10 ^ gk(iady)
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * actepeAlternative + c2 * c1 * actepeAlternative / _
                                          actwHalternative + c4 * c1 / ((actwHalternative ^ 8) * _
                                                                        (actepeAlternative ^ 4)) + _
                                          c5 * c1 / ((actwHalternative ^ 8) * (actepeAlternative ^ 3)))
                        Reguess(jjf) = "r"
                        gx(jjf) = Log10(x(jjf))
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * actepeAlternative
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' The denominator mixes terms in c1·ape² with terms in powers of aH alone (c6 to
                ' c8), and j0 is then taken as c1·x(jjf)·aH⁵·ape².
                If idy(j) = 600610 Then
                    iadxx(60)
                    j0 = iadx
                    iadxx(61)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(60)
                        j0 = iadx
                        iadxx(61)
                        jjf = iadx
                    End If
                    iadyy(600610)
                    c1 = 10 ^ gk(iady)
                    iadyy(3300600)
                    c2 = 10 ^ gk(iady)
                    iadyy(3300601)
                    c3 = 10 ^ gk(iady)
                    iadyy(3300602)
                    c4 = 10 ^ gk(iady)
                    iadyy(3300603)
                    c5 = 10 ^ gk(iady)
                    iadyy(3300610)
                    c6 = 10 ^ gk(iady)
                    iadyy(3300611)
                    c7 = 10 ^ gk(iady)
                    iadyy(3300612)
                    c8 = 10 ^ gk(iady)
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * (actepeAlternative ^ 2) * (actwHalternative ^ 2) + c2 * c1 * _
                                          (actepeAlternative ^ 2) * actwHalternative + c3 * c1 * _
                                          (actepeAlternative ^ 2) + _
                                          c4 * c1 * (actepeAlternative ^ 2) / actwHalternative + c5 * c1 * _
                                          (actepeAlternative ^ 2) * (actwHalternative ^ 3) + c6 * actwHalternative + _
                                          c7 * actwHalternative ^ 2 + c8 * actwHalternative ^ 3)
                        Reguess(jjf) = "r"
                        gx(jjf) = Log10(x(jjf))
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * (actwHalternative ^ 5) * (actepeAlternative ^ 2)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Sets found210211 so the three-column pass after the loop can refine column 211
                ' when the 211/212 row also exists; this block still makes its own two-column
                ' guess first.
                If idy(j) = 2102110 Then
                    found210211 = True
                    iadyy(2102110)
                    c1 = 10 ^ gk(iady)
                    iadyy(2113300)
                    c2 = 10 ^ gk(iady)
                    iadyy(2113301)
                    c3 = 10 ^ gk(iady)
                    iadyy(2113302)
                    c4 = 10 ^ gk(iady)
                    iadyy(2113303)
                    c5 = 10 ^ gk(iady)
                    iadyy(2113304)
                    c6 = 10 ^ gk(iady)
                    iadxx(210)
                    j0 = iadx
                    iadxx(211)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(210)
                        j0 = iadx
                        iadxx(211)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        ' The c1 term carries both activities, while c2 to c6 multiply or divide
                        ' by powers of aH only, so at fixed pH their sum is one constant.
                        x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 2) * actepeAlternative + c2 * (actwHalternative ^ 2) + _
                                          c3 * actwHalternative + _
                                          c4 / actwHalternative + c5 / (actwHalternative ^ 2) + c6 / _
                                          (actwHalternative ^ 2))
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * (actwHalternative ^ 2) * actepeAlternative
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Here j0 is the column for id 212 and jjf the column for 211. Unlike the other
                ' pairs, x(j0) is x(jjf) divided by c7·aH⁶·ape³, and the c8, c9 and c01 terms in
                ' the denominator are divided by that same product.
                If idy(j) = 2112120 Then
                    found211212 = True
                    iadyy(2113300)
                    c2 = 10 ^ gk(iady)
                    iadyy(2113301)
                    c3 = 10 ^ gk(iady)
                    iadyy(2113302)
                    c4 = 10 ^ gk(iady)
                    iadyy(2113303)
                    c5 = 10 ^ gk(iady)
                    iadyy(2113304)
                    c6 = 10 ^ gk(iady)
                    iadyy(2112120)
                    c7 = 10 ^ gk(iady)
                    iadyy(2123300)
                    c8 = 10 ^ gk(iady)
                    iadyy(2123301)
                    c9 = 10 ^ gk(iady)
                    iadyy(2123302)
                    c01 = 10 ^ gk(iady)
                    iadxx(212)
                    j0 = iadx
                    iadxx(211)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(212)
                        j0 = iadx
                        iadxx(211)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c7 * (actwHalternative ^ 6) * (actepeAlternative ^ 3) + c2 * (actwHalternative ^ 2) + _
                                          c3 * actwHalternative + _
                                          c4 / actwHalternative + c5 / (actwHalternative ^ 2) + c6 / (actwHalternative ^ 2) + _
                                          c8 / (c7 * (actwHalternative ^ 5) * (actepeAlternative ^ 3)) + _
                                          c9 / (c7 * (actwHalternative ^ 4) * (actepeAlternative ^ 3)) + _
                                          c01 / (c7 * (actwHalternative ^ 4) * (actepeAlternative ^ 3)))
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = x(jjf) / (c7 * (actwHalternative ^ 6) * (actepeAlternative ^ 3))
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' The column for id 360 enters as a square, so the balance is quadratic in x(jjf):
                ' c7·x² + c8·x + c9 = 0, with c9 the negative of 2·t(j0)+t(jjf) so that t(j0)
                ' counts twice.
                If idy(j) = 3603610 Then
                    iadyy(3603610)
                    c1 = 10 ^ gk(iady)
                    iadyy(3600000)
                    c2 = 10 ^ gk(iady)
                    iadyy(3613300)
                    c3 = 10 ^ gk(iady)
                    iadyy(3613302)
                    c4 = 10 ^ gk(iady)
                    iadyy(3613303)
                    c5 = 10 ^ gk(iady)
                    iadxx(360)
                    j0 = iadx
                    iadxx(361)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(360)
                        j0 = iadx
                        iadxx(361)
                        jjf = iadx
                    End If
                    'quadratic in the free concentration
                    c7 = 2 * c1 * (actwHalternative ^ 4) * (actepeAlternative ^ 2)
                    c8 = 1 + c2 * Math.Sqrt(c1) * (actwHalternative ^ 2) * (actepeAlternative ^ 2) + c3 * (actwHalternative ^ 2) + _
                    c4 * actwHalternative + c5 / actwHalternative
                    c9 = -1 * (2 * t(j0) + t(jjf))
                    If -c9 > D0min And Not Reguess(jjf) = "n" Then
                        ' Takes the positive root. For example, c7 = 2, c8 = 1 and c9 = -1 give
                        ' sqrt(1+8) = 3 and x = (-1+3)/4 = 0.5, which satisfies 2·0.25 + 0.5 - 1 =
                        ' 0.
                        x(jjf) = (-c8 + Math.Sqrt(c8 ^ 2 - 4 * c7 * c9)) / (2 * c7)
                        ' When c7 is tiny, the root formula subtracts two nearly equal numbers and
                        ' can lose its digits. A result at or below D0min therefore falls back to
                        ' the linear estimate -c9/c8.
                        If x(jjf) <= D0min Then
                            x(jjf) = -c9 / c8
                        End If
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            ' x(j0) grows with the square of x(jjf), so halving x(jjf) quarters
                            ' x(j0).
                            x(j0) = c1 * (x(jjf) ^ 2) * (actwHalternative ^ 4) * (actepeAlternative ^ 2)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Same quadratic scheme as the 360/361 pair, but only c6/aH² multiplies x², each
                ' total counts once, and x(j0) is linear in x(jjf) through c1·ape.
                If idy(j) = 2302310 Then
                    iadyy(2302310)
                    c1 = 10 ^ gk(iady)
                    iadyy(2313300)
                    c2 = 10 ^ gk(iady)
                    iadyy(2313301)
                    c3 = 10 ^ gk(iady)
                    iadyy(2313302)
                    c4 = 10 ^ gk(iady)
                    iadyy(2313303)
                    c5 = 10 ^ gk(iady)
                    iadyy(2313304)
                    c6 = 10 ^ gk(iady)
                    iadxx(230)
                    j0 = iadx
                    iadxx(231)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(230)
                        j0 = iadx
                        iadxx(231)
                        jjf = iadx
                    End If
                    c7 = c6 / (actwHalternative ^ 2)
                    c8 = 1 + c1 * actepeAlternative + c2 / actwHalternative + c3 * (actwHalternative ^ 2) + _
                    c4 / (actwHalternative ^ 3) + c5 / (actwHalternative ^ 4)
                    c9 = -1 * (t(j0) + t(jjf))
                    If -c9 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = (-c8 + Math.Sqrt(c8 ^ 2 - 4 * c7 * c9)) / (2 * c7)
                        If x(jjf) <= D0min Then
                            x(jjf) = -c9 / c8
                        End If
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * actepeAlternative
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' Sets found760761 for the three-column pass after the loop; the flag is set
                ' whether or not the guess itself is made.
                If idy(j) = 7607610 Then
                    found760761 = True
                    iadyy(7607610)
                    c1 = 10 ^ gk(iady)
                    iadyy(3307600)
                    c2 = 10 ^ gk(iady)
                    iadyy(3307601)
                    c3 = 10 ^ gk(iady)
                    iadyy(3307610)
                    c4 = 10 ^ gk(iady)
                    iadyy(3307611)
                    c5 = 10 ^ gk(iady)
                    iadxx(760)
                    j0 = iadx
                    iadxx(761)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(760)
                        j0 = iadx
                        iadxx(761)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Reguess(jjf) > "n" Then
                        x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 6) * (actepeAlternative ^ 6) + _
                                          c2 * (actwHalternative ^ 7) * (actepeAlternative ^ 6) + c3 * (actwHalternative ^ 5) * _
                                          (actepeAlternative ^ 6) + c4 * actwHalternative + c5 / actwHalternative)
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * (actwHalternative ^ 6) * (actepeAlternative ^ 6)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' The pair here is 762 as j0 and 761 as jjf, and x(j0) = x(jjf)/(c6·aH³·ape²), so
                ' its denominator term is 1/(c6·aH³·ape²). c4 and c5 come from the same constants
                ' the 760/761 block reads.
                If idy(j) = 7617620 Then
                    found761762 = True
                    iadyy(3307610)
                    c4 = 10 ^ gk(iady)
                    iadyy(3307611)
                    c5 = 10 ^ gk(iady)
                    iadyy(7617620)
                    c6 = 10 ^ gk(iady)
                    iadyy(3307620)
                    c7 = 10 ^ gk(iady)
                    iadxx(762)
                    j0 = iadx
                    iadxx(761)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(762)
                        j0 = iadx
                        iadxx(761)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + 1 / (c6 * actwHalternative ^ 3 * actepeAlternative ^ 2) + c4 * actwHalternative + _
                                          c5 / actwHalternative + c7 / (c6 * actwHalternative ^ 2 * actepeAlternative ^ 2))
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = x(jjf) / (c6 * actwHalternative ^ 3 * actepeAlternative ^ 2)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' The c8 term enters the denominator as a bare constant independent of both
                ' activities, so x(jjf) can never exceed ctot0/(1+c8).
                If idy(j) = 7407410 Then
                    iadyy(7407410)
                    c1 = 10 ^ gk(iady)
                    iadyy(7403302)
                    c2 = 10 ^ gk(iady)
                    iadyy(7400020)
                    c3 = 10 ^ gk(iady)
                    iadyy(7403301)
                    c4 = 10 ^ gk(iady)
                    iadyy(7403300)
                    c5 = 10 ^ gk(iady)
                    iadyy(7400021)
                    c6 = 10 ^ gk(iady)
                    iadyy(7413300)
                    c7 = 10 ^ gk(iady)
                    iadyy(7410021)
                    c8 = 10 ^ gk(iady)
                    iadxx(740)
                    j0 = iadx
                    iadxx(741)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(740)
                        j0 = iadx
                        iadxx(741)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 3) * (actepeAlternative ^ 2) + c2 * c1 * _
                                          (actwHalternative ^ 4) * (actepeAlternative ^ 2) + _
                                          c3 * c1 * (actwHalternative ^ 2) * (actepeAlternative ^ 2) + _
                                          c4 * c1 * (actwHalternative ^ 2) * (actepeAlternative ^ 2) + _
                                          c5 * c1 * (actwHalternative ^ 4) * (actepeAlternative ^ 2) + _
                                          c6 * c1 * (actwHalternative ^ 3) * (actepeAlternative ^ 2) + _
                                          c7 * (actwHalternative ^ 2) + c8)
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * (actwHalternative ^ 3) * (actepeAlternative ^ 2)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
                ' As with the other pairs, x(j0) = c1·x(jjf)·aH³·ape², which is the first
                ' denominator term times x(jjf).
                If idy(j) = 8708710 Then
                    iadyy(8708710)
                    c1 = 10 ^ gk(iady)
                    iadyy(8703300)
                    c2 = 10 ^ gk(iady)
                    iadyy(8713300)
                    c3 = 10 ^ gk(iady)
                    iadyy(8713301)
                    c4 = 10 ^ gk(iady)
                    iadyy(8713302)
                    c5 = 10 ^ gk(iady)
                    iadyy(8713303)
                    c6 = 10 ^ gk(iady)
                    iadxx(870)
                    j0 = iadx
                    iadxx(871)
                    jjf = iadx
                    If j0 > jjf Then
                        excol(j0, jjf)
                        iadxx(870)
                        j0 = iadx
                        iadxx(871)
                        jjf = iadx
                    End If
                    ctot0 = t(j0) + t(jjf)
                    If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                        x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 3) * (actepeAlternative ^ 2) + c2 * c1 * _
                                          (actwHalternative ^ 2) * (actepeAlternative ^ 2) + _
                                          c3 * (actwHalternative ^ 3) + c4 * (actwHalternative ^ 2) + c5 * actwHalternative + _
                                          c6 / actwHalternative)
                        gx(jjf) = Log10(x(jjf))
                        Reguess(jjf) = "r"
                        If Reguess(j0) <> "n" Then
                            x(j0) = c1 * x(jjf) * (actwHalternative ^ 3) * (actepeAlternative ^ 2)
                            gx(j0) = Log10(x(j0))
                            Reguess(j0) = "r"
                        End If
                    End If
                End If
            Next j
            ' When both reactions exist, column 211 shares one balance with 210 and 212. It is
            ' recomputed from the sum of all three totals, with a denominator holding the terms of
            ' both pair formulas, while 210 and 212 keep their pair values.
            If found210211 And found211212 Then
                iadxx(210)
                j0 = iadx
                iadxx(211)
                jjf = iadx
                iadxx(212)
                jj0 = iadx
                iadyy(2102110)
                c1 = 10 ^ gk(iady)
                iadyy(2113300)
                c2 = 10 ^ gk(iady)
                iadyy(2113301)
                c3 = 10 ^ gk(iady)
                iadyy(2113302)
                c4 = 10 ^ gk(iady)
                iadyy(2113303)
                c5 = 10 ^ gk(iady)
                iadyy(2113304)
                c6 = 10 ^ gk(iady)
                iadyy(2112120)
                c7 = 10 ^ gk(iady)
                iadyy(2123300)
                c8 = 10 ^ gk(iady)
                iadyy(2123301)
                c9 = 10 ^ gk(iady)
                iadyy(2123302)
                c01 = 10 ^ gk(iady)
                ' The two swaps leave column 211 at a higher index than both 210 and 212, the same
                ' order the pair blocks enforced.
                If j0 > jjf Then
                    excol(j0, jjf)
                    iadxx(210)
                    j0 = iadx
                    iadxx(211)
                    jjf = iadx
                End If
                If jj0 > jjf Then
                    excol(jj0, jjf)
                    iadxx(212)
                    jj0 = iadx
                    iadxx(211)
                    jjf = iadx
                End If
                ' Pooling all three totals counts every unit of the three columns once, in the
                ' single equation solved for 211.
                ctot0 = t(j0) + t(jjf) + t(jj0)
                If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                    x(jjf) = ctot0 / (1 + c1 * (actwHalternative ^ 2) * actepeAlternative + c2 * (actwHalternative ^ 2) + _
                                      c3 * actwHalternative + c4 / actwHalternative + c5 / (actwHalternative ^ 2) + c6 / _
                                      (actwHalternative ^ 2) + 1 / (c7 * (actwHalternative ^ 6) * (actepeAlternative ^ 3)) + _
                                      c8 / (c7 * (actwHalternative ^ 5) * (actepeAlternative ^ 3)) + _
                                      c9 / (c7 * (actwHalternative ^ 4) * (actepeAlternative ^ 3)) + c01 / _
                                      (c7 * (actwHalternative ^ 4) * (actepeAlternative ^ 3)))
                    gx(jjf) = Log10(x(jjf))
                    Reguess(jjf) = "r"
                End If
            End If
            ' Same three-column refinement for 760, 761 and 762: it solves for 761 from the pooled
            ' totals with the terms of both pair formulas, and 760 and 762 keep their pair values.
            If found760761 And found761762 Then
                iadyy(7607610)
                c1 = 10 ^ gk(iady)
                iadyy(3307600)
                c2 = 10 ^ gk(iady)
                iadyy(3307601)
                c3 = 10 ^ gk(iady)
                iadyy(3307610)
                c4 = 10 ^ gk(iady)
                iadyy(3307611)
                c5 = 10 ^ gk(iady)
                iadyy(7617620)
                c6 = 10 ^ gk(iady)
                iadyy(3307620)
                c7 = 10 ^ gk(iady)
                iadxx(760)
                j0 = iadx
                iadxx(761)
                jjf = iadx
                iadxx(762)
                jj0 = iadx
                If j0 > jjf Then
                    excol(j0, jjf)
                    iadxx(760)
                    j0 = iadx
                    iadxx(761)
                    jjf = iadx
                End If
                If jj0 > jjf Then
                    excol(jj0, jjf)
                    iadxx(762)
                    jj0 = iadx
                    iadxx(761)
                    jjf = iadx
                End If
                ctot0 = t(j0) + t(jjf) + t(jj0)
                If ctot0 > D0min And Not Reguess(jjf) = "n" Then
                    x(jjf) = (ctot0 / (1 + c1 * (actwHalternative ^ 6) * (actepeAlternative ^ 6) + 1 / _
                                       (c6 * (actwHalternative ^ 3) * (actepeAlternative ^ 2)) + c2 * (actwHalternative ^ 7) * (actepeAlternative ^ 6) + _
                                       c3 * (actwHalternative ^ 5) * (actepeAlternative ^ 6) + c4 * actwHalternative + c5 / _
                                       actwHalternative + (c7 / (c6 * (actwHalternative ^ 2) * (actepeAlternative ^ 2)))))
                    gx(jjf) = Log10(x(jjf))
                    Reguess(jjf) = "r"
                End If
            End If
        End If
        'count the reguessed species
        k = 0
        For jcol = 1 To nnn
            If Reguess(jcol) = "r" Then
                k = k + 1
                iadyy(idx(jcol))
                j = iady
            End If
        Next jcol
PubEnd:
    End Sub

    ''' <summary>
    ''' Gives columns with a total above D0min a first value x = t/(1 + Σ β·aH^±n), where each β is
    ''' 10 raised to gk of the row found by iadyy, chosen by the column's idx. Columns whose idx is
    ''' not listed keep their value. Several branches then scale the result down in suspension mode
    ''' or when SC_Solcon(1) is positive.
    ''' </summary>
    Sub guess1(ByRef actE As Double, ByRef actH As Single)
        '******************************************************************************
        ' guess to furnish the initial iterate from the stability constants
        '******************************************************************************
        Dim j As Integer
        Dim beta1 As Double
        Dim beta2 As Double
        Dim beta3 As Double
        Dim beta4 As Double
        Dim beta5 As Double
        Dim beta6 As Double
        Dim beta7 As Double
        Dim beta8 As Double
        Dim beta9 As Double
        Dim k1 As Double
        Dim cc As Double
        Dim cx As Double
        Dim c1 As Double
        Dim e11 As Double
        Dim f11 As Double
        Dim g11 As Double

        ' All betas, c1 and cx are reset on each pass, so a constant read for one id cannot leak
        ' into the next id's formula.
        For j = 1 To nnn
            beta1 = 0
            beta2 = 0
            beta3 = 0
            beta4 = 0
            beta5 = 0
            beta6 = 0
            beta7 = 0
            beta8 = 0
            beta9 = 0
            c1 = 0
            cx = 0
            ' Zero totals and columns flagged "n" are skipped here, so even the 360 and 600
            ' branches, which do not test k1 themselves, only see totals above D0min.
            If t(j) <= D0min Or Reguess(j) = "n" Then GoTo LOOPTWO
            If idx(j) = 140 Then
                iadyy(3301400)
                beta1 = 10 ^ gk(iady)
                iadyy(3301401)
                beta2 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    ' For example, β1 = 1e7, β2 = 0 and aH = 1e-7 give a denominator of 1 + 1 = 2,
                    ' so half the total becomes x.
                    x(j) = k1 / (1 + (beta1 * actH) + (beta2 * actH ^ 2))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 580 Then
                iadyy(3305800)
                beta1 = 10 ^ gk(iady)
                iadyy(3305801)
                beta2 = 10 ^ gk(iady)
                iadyy(3305802)
                beta3 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta1 * actH + beta2 * actH ^ 2 + beta3 * actH ^ 3)
                    ' With SC_Solcon(1) positive and aH above 1e-6 (pH below 6), the guess is cut
                    ' a thousandfold.
                    If SC_Solcon(1) > 0 And actH > 0.000001 Then x(j) = x(j) * 0.001
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 969 Then
                iadyy(3309691)
                beta1 = 10 ^ gk(iady)
                iadyy(3309692)
                beta2 = 10 ^ gk(iady)
                iadyy(3309693)
                beta3 = 10 ^ gk(iady)
                iadyy(3309694)
                beta4 = 10 ^ gk(iady)
                iadyy(3309695)
                beta5 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta1 * actH) + (beta2 * actH ^ 2) + (beta3 * actH ^ 3) + (beta4 * actH ^ 4) + _
                                 (beta5 * actH ^ 5))
                    If SC_Solcon(1) > 0 And actH > 0.000001 Then x(j) = x(j) * 0.001
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 974 Then
                iadyy(9743300)
                beta1 = 10 ^ gk(iady)
                iadyy(9743301)
                beta2 = 10 ^ gk(iady)
                iadyy(9743302)
                beta3 = 10 ^ gk(iady)
                iadyy(9743303)
                beta4 = 10 ^ gk(iady)
                iadyy(9743304)
                beta5 = 10 ^ gk(iady)
                iadyy(9743305)
                beta6 = 10 ^ gk(iady)
                iadyy(9743306)
                beta7 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta1 * actH) + (beta2 * actH ^ 2) + (beta3 * actH ^ 3) + (beta4 * actH ^ 4) + _
                                 (beta5 * actH ^ 5) + (beta6 * actH ^ 6) + (beta7 * actH ^ 7))
                    If SC_Solcon(1) > 0 And actH > 0.000001 Then x(j) = x(j) * 0.001
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 903 Then
                iadyy(9033301)
                beta2 = 10 ^ gk(iady)
                iadyy(9033302)
                beta3 = 10 ^ gk(iady)
                iadyy(9033303)
                beta4 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    ' For this id the denominator mixes β2·aH, β3·aH³ and β4/aH; the scaling below
                    ' then depends on the size of the total.
                    x(j) = k1 / (1 + (beta2 * actH) + (beta3 * actH ^ 3) + (beta4 / actH))
                    ' Totals above 1e-4 are rescaled by a band target over k1. For example, k1 =
                    ' 0.002 falls in the last band, so x is multiplied by 0.0005/0.002 = 0.25;
                    ' totals of 1e-4 or less stay as computed.
                    If k1 > 0.0001 And k1 < 0.0005 Then
                        x(j) = x(j) * 0.0001 / k1
                    ElseIf k1 >= 0.0005 And k1 < 0.001 Then
                        x(j) = x(j) * 0.0003 / k1
                    ElseIf k1 >= 0.001 Then
                        x(j) = x(j) * 0.0005 / k1
                    End If
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 30 Then
                iadyy(303300)
                beta1 = 10 ^ gk(iady)
                iadyy(303301)
                beta2 = 10 ^ gk(iady)
                iadyy(303303)
                beta3 = 10 ^ gk(iady)
                iadyy(303302)
                beta4 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    ' Here every constant divides by a power of aH, so the computed share shrinks
                    ' as aH rises.
                    x(j) = k1 / (1 + (beta1 / actH) + (beta2 / actH ^ 2) + (beta3 / actH ^ 3) + (beta4 / actH ^ 4))
                    ' cc is a cap that scales with aH³; for example, aH = 1e-7 gives 1e8·1e-21 =
                    ' 1e-13.
                    cc = 100000000.0 * actH ^ 3
                    ' In suspension mode with idom 5 or 6, the guess is either clipped to cc or,
                    ' when already below it, cut a thousandfold. A further factor of 0.1 applies
                    ' when aH is below 1e-6 (pH above 6).
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then
                        If x(j) > cc Then
                            x(j) = cc
                        Else
                            x(j) = x(j) * 0.001
                        End If
                        If actH < 0.000001 Then x(j) = x(j) * 0.1
                    End If
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 732 Then
                iadyy(3307320)
                beta2 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 * actH))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 730 Then
                iadyy(3307300)
                beta3 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta3 * actH))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 281 Then
                iadyy(2813300)
                beta4 = 10 ^ gk(iady)
                iadyy(2813301)
                beta5 = 10 ^ gk(iady)
                iadyy(2813302)
                beta6 = 10 ^ gk(iady)
                iadyy(2813303)
                beta7 = 10 ^ gk(iady)
                iadyy(2813304)
                beta8 = 10 ^ gk(iady)
                iadyy(2813305)
                beta9 = 10 ^ gk(iady)
                iadyy(2817320)
                c1 = 10 ^ gk(iady)
                ' c1 couples this column to the column for id 732, whose current x is read as cx.
                ' guess1 has already set that column in this loop if its index is lower; otherwise
                ' cx holds the value from before this call.
                If c1 > 0 Then
                    iadxx(732)
                    cx = x(iadx)
                End If
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta4 / actH) + (beta5 / actH ^ 2) + (beta6 / actH ^ 3) + (beta7 / actH ^ 4) + _
                                 (beta8 / actH) + (beta9 / actH ^ 1.3333333333333333) + (c1 * cx))
                    cc = 100 * actH ^ 3
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then
                        If x(j) > cc Then
                            x(j) = cc
                        Else
                            x(j) = x(j) * 0.001
                        End If
                        If actH < 0.000001 Then x(j) = x(j) * 0.1
                    End If
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 280 Then
                iadyy(2803300)
                beta2 = 10 ^ gk(iady)
                iadyy(2803302)
                beta3 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 / actH) + (beta3 / actH ^ 2))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 470 Then
                iadyy(4703300)
                beta2 = 10 ^ gk(iady)
                iadyy(4703301)
                ' The second constant is optional: when iadyy leaves iady at zero, β3 is zero and
                ' only the β2/aH term remains.
                If iady <> 0 Then beta3 = 10 ^ gk(iady) Else beta3 = 0#
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta2 / actH + beta3 / actH ^ 3)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 61 Then
                iadyy(3300610)
                beta6 = 10 ^ gk(iady)
                iadyy(3300611)
                beta7 = 10 ^ gk(iady)
                iadyy(3300612)
                beta8 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta6 * actH) + (beta7 * actH ^ 2) + (beta8 * actH ^ 3))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 60 Then
                iadyy(3300600)
                beta2 = 10 ^ gk(iady)
                iadyy(3300601)
                beta3 = 10 ^ gk(iady)
                iadyy(3300602)
                beta4 = 10 ^ gk(iady)
                iadyy(3300603)
                beta5 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta1 * (actE ^ 2) * (actH ^ 2) + (beta2 / actH) + (beta3 / _
                               actH ^ 2) + (beta4 / actH ^ 3) + (beta5 * actH))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 211 Then
                iadyy(2113300)
                beta2 = 10 ^ gk(iady)
                iadyy(2113301)
                beta3 = 10 ^ gk(iady)
                iadyy(2113302)
                beta4 = 10 ^ gk(iady)
                iadyy(2113303)
                beta5 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 * actH ^ 2) + (beta3 * actH) + (beta4 / actH) + (beta5 / _
                               actH ^ 2))
                    ' For this id the suspension cap is 0.01·aH, which is 1e-9 at aH = 1e-7, with
                    ' a further hundredfold cut when aH is below 1e-7.
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then
                        cc = 0.01 * actH
                        If x(j) > cc Then
                            x(j) = cc
                        Else
                            x(j) = x(j) * 0.001
                        End If
                        If actH < 0.0000001 Then x(j) = x(j) * 0.01
                    End If
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 212 Then
                iadyy(2123300)
                beta8 = 10 ^ gk(iady)
                iadyy(2123301)
                beta9 = 10 ^ gk(iady)
                iadyy(2123302)
                c1 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta8 * actH) + (beta9 * actH ^ 2) + (c1 * actH ^ 2))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 361 Then
                iadyy(3613300)
                beta3 = 10 ^ gk(iady)
                iadyy(3613302)
                beta4 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta3 * actH ^ 2 + beta4 * actH + beta5 / actH)
                    ' In suspension mode this guess is reduced by seven orders of magnitude.
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then x(j) = x(j) * 0.0000001
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 360 And iady <> 0 And actE <> 0 Then
                iadyy(3600000)
                beta2 = 10 ^ gk(iady)
                e11 = beta2 * actE
                f11 = 2
                g11 = -2 * t(j)
                ' For example, e11 = 1 and t = 4 give (-2 + sqrt(4 + 32))/2 = 2, so x becomes 4.
                x(j) = (-f11 + Math.Sqrt(f11 ^ 2 - 4 * e11 * g11)) / (2 * e11)
                ' If the root collapses to D0min or below, y falls back to -g11/f11, which equals
                ' t(j), and is then squared like the root.
                If Math.Abs(x(j)) <= D0min Then x(j) = -g11 / f11
                x(j) = x(j) ^ 2
                gx(j) = Log10(x(j))
                Reguess(j) = "r"
            ElseIf idx(j) = 231 Then
                iadyy(2313300)
                beta2 = 10 ^ gk(iady)
                iadyy(2313301)
                If iady <> 0 Then beta3 = 10 ^ gk(iady) Else beta3 = 0#
                iadyy(2313302)
                If iady <> 0 Then beta4 = 10 ^ gk(iady) Else beta4 = 0#
                iadyy(2313303)
                If iady <> 0 Then beta5 = 10 ^ gk(iady) Else beta5 = 0#
                iadyy(2311400)
                If iady <> 0 Then beta7 = 10 ^ gk(iady) Else beta7 = 0#
                ' The column for id 140 is read only when its coupling constant is positive, so
                ' otherwise cx stays zero and the β7 term vanishes.
                If beta7 > 0 Then
                    iadxx(140)
                    cx = x(iadx)
                End If
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 / actH) + (beta3 / actH ^ 2) + (beta4 / actH ^ 3) + (beta5 / actH ^ 4) + (beta7 * cx))
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then
                        cc = 10000000.0 * actH ^ 2
                        If x(j) > cc Then
                            x(j) = cc
                        Else
                            x(j) = x(j) * 0.001
                        End If
                        If actH < 0.0000001 Then x(j) = x(j) * 0.01
                    End If
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 950 Then
                iadyy(9503300)
                beta2 = 10 ^ gk(iady)
                iadyy(9503301)
                If iady <> 0 Then beta3 = 10 ^ gk(iady) Else beta3 = 0
                iadyy(9503302)
                If iady <> 0 Then beta4 = 10 ^ gk(iady) Else beta4 = 0
                iadyy(9503303)
                If iady <> 0 Then beta5 = 10 ^ gk(iady) Else beta5 = 0
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 / actH) + (beta3 / actH ^ 2) + (beta4 / actH ^ 3) + _
                                 (beta5 / actH ^ 4))
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then x(j) = x(j) * 0.01
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 600 Then
                ' This id has no formula of its own: the value already in x is kept, cut a
                ' hundredfold in suspension mode, and its log refreshed.
                If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then x(j) = x(j) * 0.01
                gx(j) = Log10(x(j))
                Reguess(j) = "r"
            ElseIf idx(j) = 760 Then
                iadyy(3307600)
                beta2 = 10 ^ gk(iady)
                iadyy(3307601)
                beta3 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta2 * actH + beta3 / actH)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 761 Then
                iadyy(3307610)
                beta4 = 10 ^ gk(iady)
                iadyy(3307611)
                beta5 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta4 * actH + beta5 / actH)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 762 Then
                iadyy(3307620)
                beta7 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta7 * actH)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 740 Then
                iadyy(7403302)
                beta2 = 10 ^ gk(iady)
                iadyy(7400020)
                beta3 = 10 ^ gk(iady)
                iadyy(7403301)
                beta4 = 10 ^ gk(iady)
                iadyy(7403300)
                beta5 = 10 ^ gk(iady)
                iadyy(7400021)
                beta6 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    ' β2 and β5 both multiply aH and β3 and β4 both divide by it, so each pair
                    ' acts as one combined term, and β6 adds a constant independent of aH.
                    x(j) = k1 / (1 + beta2 * actH + beta3 / actH + beta4 / actH + beta5 * actH + beta6)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 741 Then
                iadyy(7413300)
                beta7 = 10 ^ gk(iady)
                iadyy(7410021)
                beta8 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta7 * (actH ^ 2)) + beta8)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 870 Then
                iadyy(8703300)
                beta2 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + beta2 / actH)
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 871 Then
                iadyy(8713300)
                beta3 = 10 ^ gk(iady)
                iadyy(8713301)
                beta4 = 10 ^ gk(iady)
                iadyy(8713302)
                beta5 = 10 ^ gk(iady)
                iadyy(8713303)
                beta6 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta3 * (actH ^ 3)) + (beta4 * (actH ^ 2)) + (beta5 * actH) + (beta6 / actH))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 891 Then
                iadyy(8913300)
                beta3 = 10 ^ gk(iady)
                iadyy(8913301)
                beta4 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta3 / actH) + (beta4 / actH ^ 4))
                    If (idom = 5 Or idom = 6) And shm_mode = "Suspension" Then x(j) = x(j) * 0.0001
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            ElseIf idx(j) = 770 Then
                iadyy(3307701)
                beta2 = 10 ^ gk(iady)
                k1 = t(j)
                If k1 > D0min Then
                    x(j) = k1 / (1 + (beta2 / actH ^ 2))
                    gx(j) = Log10(x(j))
                    Reguess(j) = "r"
                End If
            End If
LOOPTWO:
        Next j
    End Sub

    ''' <summary>
    ''' Swaps two columns in idx, x, gx, t and tdissolved, and the matching columns of a and b over
    ''' all rows of the six blocks. Because idx moves with the data, callers must look ids up again
    ''' afterwards. Reguess is not swapped, so its flags stay with the position.
    ''' </summary>
    Sub excol(ByRef Jjex As Integer, ByRef J0ex As Integer)
        '******************************************************************************
        ' interchange column Jjex and J0ex
        '******************************************************************************
        Dim k As Integer
        Dim idswap As Integer
        Dim valswap As Double
        Dim flagswap As String
        Dim ii As Integer
        ' k spans every row of all six blocks, so the swap reaches rows beyond the aqueous ones as
        ' well.
        k = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)
        idswap = idx(J0ex)
        idx(J0ex) = idx(Jjex)
        idx(Jjex) = idswap
        valswap = x(J0ex)
        x(J0ex) = x(Jjex)
        x(Jjex) = valswap
        valswap = gx(J0ex)
        gx(J0ex) = gx(Jjex)
        gx(Jjex) = valswap
        valswap = t(J0ex)
        t(J0ex) = t(Jjex)
        t(Jjex) = valswap
        flagswap = tdissolved(J0ex)
        tdissolved(J0ex) = tdissolved(Jjex)
        tdissolved(Jjex) = flagswap
        For ii = 1 To k
            valswap = a(ii, J0ex)
            a(ii, J0ex) = a(ii, Jjex)
            a(ii, Jjex) = CSng(valswap)
            valswap = b(ii, J0ex)
            b(ii, J0ex) = b(ii, Jjex)
            b(ii, Jjex) = CSng(valswap)
        Next ii
    End Sub

    ''' <summary>
    ''' Chooses, for each dependent row of blocks 3 and 4, one column that row will determine, in an
    ''' order that makes the system triangular. Single-entry rows go first, then rows left with one
    ''' free entry, and Fix_mthd breaks the remaining ties. The chosen ids go to Idfixed with their
    ''' row ids in reg, AqTransform eliminates them, and pointer rebuilds the sparse lists.
    ''' </summary>
    Sub solid()
        Dim wx As Double
        Dim m1 As Integer
        Dim nt2 As Integer
        Dim jmin As Integer
        Dim i As Integer
        Dim nni As Integer
        Dim nn1 As Integer
        Dim nt As Integer
        Dim mbal(,) As Integer
        Dim xt(100) As Integer
        Dim dep1(100) As Integer
        Dim reg(100) As Integer
        Dim s As Integer
        Dim x1 As Integer
        Dim u As Integer
        Dim flag As Boolean
        Dim x0 As Integer
        Dim nrow As Integer
        Dim nsol As Integer
        Dim idcaly(100) As Integer
        Dim sweepfixed As Boolean
        Dim nt1 As Integer
        Dim naqs As Integer
        Dim naq(100) As Integer
        Dim ndep(100) As Integer
        Dim nent As Integer
        Dim nmin As Integer
        Dim c1 As Double

        'group dependent species into a triangular matrix
        'mbal   independent species with a non-zero coefficient in each dependent row
        'idcaly number of entries of each dependent row in mbal
        'xt     independent species that are not yet fixed
        'reg    dependent species that fix the entries of Idfixed
        'Fix_mthd: 1=lowest total concentration,
        '2=max number of non-zero coefficients in the aqueous species,
        '3=fewest occurrences among the dependent species,4=lowest log(conc),
        '5=highest log(conc)
        Array.Clear(reg, 0, reg.Length)
        Array.Clear(Idfixed, 0, Idfixed.Length)
        Array.Clear(dep1, 0, dep1.Length)
        Array.Clear(idcaly, 0, idcaly.Length)
        Erase mbal
        Array.Clear(xt, 0, xt.Length)
        Array.Clear(ndep, 0, ndep.Length)
        Array.Clear(naq, 0, naq.Length)
        ' nsol counts rows in blocks 3 and 4; one column is fixed per such row, and the choice
        ' loop stops once nxf reaches nsol.
        nsol = nn(3) + nn(4)
        ' With no dependent rows there is nothing to eliminate, so only the sparse lists are
        ' rebuilt.
        If nsol = 0 Then
            pointer()
            Exit Sub
        End If
        nni = nn(1) + nn(2) + 1
        nn1 = nn(1) + nn(2) + nn(3) + nn(4)
        nxf = 0
        x0 = 0
        nrow = nn1 - nni + 1
        ' mbal holds up to 18 column ids per row, so each dependent row may have at most 18
        ' coefficients of magnitude 0.001 or more.
        ReDim mbal(nrow, 18)
        'define an initial matrix in the array mbal
        For i = nni To nn1
            x0 = x0 + 1
            dep1(x0) = idy(i)
            idcaly(x0) = 0
            For s = 1 To nnn
                ' Coefficients below 0.001 in magnitude count as zero when building this pattern.
                If Math.Abs(a(i, s)) >= 0.001 Then
                    idcaly(x0) = idcaly(x0) + 1
                    u = idcaly(x0)
                    mbal(x0, u) = idx(s)
                End If
            Next s
        Next i
        'rows with a single entry fix their independent species
        s = 0
        For x0 = 1 To nsol
            If idcaly(x0) = 1 Then
                s = s + 1
                Idfixed(s) = mbal(x0, 1)
                reg(s) = dep1(x0)
                idcaly(x0) = 0
            End If
        Next x0
        ' nxf is module-level, and AqTransform later reads it as the number of elimination steps.
        nxf = s
        If nxf <> 0 Then
            ' Repeats sweeps until one fixes nothing new, because fixing a column can leave
            ' another row with one free entry. For example, with rows {A}, {A,B} and {B,C}, A is
            ' fixed first, B when {A,B} is scanned, and C once {B,C} is reached.
            Do
                sweepfixed = False
                For x0 = 1 To nsol
                    If idcaly(x0) <> 0 Then
                        nent = idcaly(x0)
                        nt = 0
                        For s = 1 To nent
                            flag = False
                            For u = 1 To nxf
                                If mbal(x0, s) = Idfixed(u) Then
                                    flag = True
                                End If
                            Next u
                            If Not flag Then
                                nt = nt + 1
                                m1 = mbal(x0, s)
                            End If
                        Next s
                        ' nt counts the row's entries not yet fixed; exactly one means the row
                        ' determines that column, whose id is left in m1.
                        If nt = 1 Then
                            nxf = nxf + 1
                            Idfixed(nxf) = m1
                            reg(nxf) = dep1(x0)
                            sweepfixed = True
                            idcaly(x0) = 0
                        End If
                    End If
                Next x0
            Loop While sweepfixed
        End If
        ' When single free entries run out before every row is covered, the pattern is rebuilt
        ' without the fixed columns and a choice rule takes over.
        If nxf <> nsol Then
            'rebuild the matrix without the fixed species
            x0 = 0
            For i = nni To nn1
                x0 = x0 + 1
                idcaly(x0) = 0
                For s = 1 To nnn
                    For u = 1 To nxf
                        If idx(s) = Idfixed(u) Then
                            GoTo loop1
                        End If
                    Next u
                    If Math.Abs(a(i, s)) >= 0.001 Then
                        idcaly(x0) = idcaly(x0) + 1
                        u = idcaly(x0)
                        mbal(x0, u) = idx(s)
                    End If
loop1:
                Next s
            Next i
            nt1 = 0
            ' Seeds xt with the first entry of the first open row, so the list-building loop below
            ' has something to compare against.
            For x0 = 1 To nsol
                If idcaly(x0) <> 0 Then
                    xt(1) = mbal(x0, 1)
                    nt1 = 1
                    ndep(1) = 0
                    Exit For
                End If
            Next x0
            If nt1 <> 0 Then
                'list the independent species that are not yet fixed
                For x0 = 1 To nsol
                    nent = idcaly(x0)
                    If nent > 0 Then
                        For u = 1 To nent
                            flag = False
                            For s = 1 To nt1
                                If mbal(x0, u) = xt(s) Then
                                    flag = True
                                End If
                            Next s
                            If Not flag Then
                                nt1 = nt1 + 1
                                xt(nt1) = mbal(x0, u)
                                ndep(nt1) = 0
                            End If
                        Next u
                    End If
                Next x0
                'count the dependent rows in which each species occurs
                For x0 = 1 To nsol
                    nent = idcaly(x0)
                    If nent > 0 Then
                        For s = 1 To nt1
                            flag = False
                            For u = 1 To nent
                                If mbal(x0, u) = xt(s) Then
                                    flag = True
                                End If
                            Next u
                            If flag Then
                                ndep(s) = ndep(s) + 1
                            End If
                        Next s
                    End If
                Next x0
                'count the non-zero coefficients in the aqueous species
                For s = 1 To nt1
                    ' naq(s) counts the aqueous rows (blocks 1 and 2) where the column has any
                    ' nonzero coefficient; Fix_mthd 2 prefers the column that appears most often.
                    naqs = nn(1) + nn(2)
                    For i = 1 To naqs
                        iadxx(xt(s))
                        x1 = iadx
                        If a(i, x1) <> 0 Then
                            naq(s) = naq(s) + 1
                        End If
                    Next i
                Next s
                Do
                    'find the dependent row with the fewest entries
                    nmin = 10
                    For x0 = 1 To nsol
                        If idcaly(x0) > 0 And idcaly(x0) <= nmin Then
                            nmin = idcaly(x0)
                            jmin = x0
                        End If
                    Next x0
                    ' A row down to one entry fixes that entry directly, without consulting
                    ' Fix_mthd.
                    If idcaly(jmin) = 1 Then
                        nxf = nxf + 1
                        Idfixed(nxf) = mbal(jmin, 1)
                        reg(nxf) = dep1(jmin)
                        idcaly(jmin) = 0
                    Else
                        nent = idcaly(jmin)
                        If Fix_mthd = 1 Then
                            c1 = 10000000000.0
                            For u = 1 To nent
                                iadxx(mbal(jmin, u))
                                x1 = iadx
                                For s = 1 To nt1
                                    ' Picks the entry with the lowest total, and the strict <
                                    ' keeps the first of equal totals. For example, entries with
                                    ' totals 1e-3 and 5e-4 give the second.
                                    If mbal(jmin, u) = xt(s) And Not xt(s) = 0 AndAlso t(x1) < c1 Then
                                        c1 = t(x1)
                                        nt2 = u
                                    End If
                                Next s
                            Next u
                        End If
                        If Fix_mthd = 2 Then
                            nmin = 0
                            For u = 1 To nent
                                For s = 1 To nt1
                                    ' Picks the entry that appears in the most aqueous rows; the
                                    ' strict > keeps the first of equal counts.
                                    If mbal(jmin, u) = xt(s) And Not xt(s) = 0 AndAlso naq(s) > nmin Then
                                        nmin = naq(s)
                                        nt2 = u
                                    End If
                                Next s
                            Next u
                        End If
                        If Fix_mthd = 3 Then
                            nmin = nsol
                            For u = 1 To nent
                                For s = 1 To nt1
                                    ' Picks the entry that occurs in the fewest open dependent
                                    ' rows, as counted in ndep.
                                    If mbal(jmin, u) = xt(s) And Not xt(s) = 0 AndAlso ndep(s) < nmin Then
                                        nmin = ndep(s)
                                        nt2 = u
                                    End If
                                Next s
                            Next u
                        End If
                        If Fix_mthd = 4 Then 'lowest log (conc)
                            wx = 999.0#
                        ElseIf Fix_mthd = 5 Then 'highest log conc
                            wx = -999.0#
                        End If
                        ' Methods 4 and 5 compare the current log value gx, starting from the
                        ' sentinels 999 and -999.
                        If Fix_mthd >= 4 Then
                            For u = 1 To nent
                                iadxx(mbal(jmin, u))
                                x1 = iadx
                                For s = 1 To nt1
                                    If mbal(jmin, u) = xt(s) And Not xt(s) = 0 Then
                                        If Fix_mthd = 4 Then
                                            If gx(x1) < wx Then
                                                wx = gx(x1)
                                                nt2 = u
                                            End If
                                        Else
                                            If Fix_mthd = 5 Then
                                                If gx(x1) > wx Then
                                                    wx = gx(x1)
                                                    nt2 = u
                                                End If
                                            End If
                                        End If
                                    End If
                                Next s
                            Next u
                        End If
                        ' nt2 is the position in mbal of the chosen entry, so this records its id
                        ' together with the row that fixed it.
                        nxf = nxf + 1
                        Idfixed(nxf) = mbal(jmin, nt2)
                        reg(nxf) = dep1(jmin)
                        idcaly(jmin) = 0
                    End If
                    'remove the fixed species from the list
                    For s = 1 To nt1
                        ' The fixed id is zeroed in xt and the gap closed by shifting later
                        ' entries, with their ndep counts, one place left, leaving the list one
                        ' shorter.
                        If xt(s) = Idfixed(nxf) Then
                            xt(s) = 0
                        End If
                    Next s
                    For s = 1 To nt1 - 1
                        If xt(s) = 0 Then
                            For u = s To nt1 - 1
                                xt(u) = xt(u + 1)
                                ndep(u) = ndep(u + 1)
                            Next u
                        End If
                    Next s
                    nt1 = nt1 - 1
                Loop While nxf < nsol
            End If
        End If
        ' AqTransform gets the chosen columns and their rows, moves them to the end of the column
        ' range and eliminates them. pointer must run after it because elimination changes which
        ' coefficients are nonzero.
        AqTransform(Idfixed, reg)
        pointer()
    End Sub

    ''' <summary>
    ''' Builds sparse access lists. For each aqueous row, jpta lists the columns with a nonzero
    ''' coefficient in a, with jmax as the count. For each column, ipta lists the rows with a
    ''' nonzero entry in B, with imax as the count. Only the first nnn - nn(3) - nn(4) columns are
    ''' indexed, which leaves out the columns AqTransform moved to the end.
    ''' </summary>
    Sub pointer()
        Dim imj As Boolean
        Dim nnm As Integer
        Dim jmi As Boolean
        Dim nnc As Integer
        Dim i As Integer
        Dim j As Integer
        '******************************************************************************
        ' creates pointers
        ' jpta(j,i) points to the nonzeros in a(j,i)
        '******************************************************************************
        imj = False
        jmi = False
        nnc = nn(1) + nn(2)
        nnm = nnn - nn(3) - nn(4)
        'find out if there is any total summation coupling
        For i = 1 To nnm
            ' tdissolved values "y" and "t" switch on filtered copies of the lists, jptadiss and
            ' iptadiss; when neither value occurs, those arrays are not reallocated.
            If tdissolved(i) = "y" Then
                jmi = True
            End If
            If tdissolved(i) = "t" Then
                imj = True
            End If
        Next i
        ReDim jpta(nnc, nnm)
        If jmi Or imj Then ReDim jptadiss(nnc, nnm)
        ReDim jmax(nnc)
        If jmi Or imj Then ReDim jmaxdiss(nnc)
        For j = 1 To nnc
            jmax(j) = 0
            If jmi Then
                jmaxdiss(j) = 0
            End If
            For i = 1 To nnm
                ' Entries below 1e-8 in magnitude count as zero, a much finer cut than the 0.001
                ' used by solid.
                If Math.Abs(a(j, i)) >= 0.00000001 Then
                    jmax(j) = jmax(j) + 1
                    jpta(j, jmax(j)) = i
                    ' Visual Basic evaluates And before Or, so a row enters the filtered list when
                    ' Aqflag2 is 0 and a "y" column exists, or when Aqflag2 is 2 and a "t" column
                    ' exists.
                    If Aqflag2(j) = 0 And jmi Or Aqflag2(j) = 2 And imj Then
                        jmaxdiss(j) = jmaxdiss(j) + 1
                        jptadiss(j, jmaxdiss(j)) = i
                    End If
                End If
            Next i
        Next j
        ReDim ipta(nnm, nnc)
        If jmi Or imj Then ReDim iptadiss(nnm, nnc)
        ReDim imax(nnm)
        If jmi Or imj Then ReDim imaxdiss(nnm)
        For i = 1 To nnm
            imax(i) = 0
            If jmi Then
                imaxdiss(i) = 0
            End If
            For j = 1 To nnc
                ' B is the same array as the b that excol swaps, since Visual Basic names are not
                ' case-sensitive.
                If Math.Abs(B(j, i)) >= 0.00000001 Then
                    imax(i) = imax(i) + 1
                    ipta(i, imax(i)) = j
                    If Aqflag2(j) = 0 And jmi Or Aqflag2(j) = 2 And imj Then
                        imaxdiss(i) = imaxdiss(i) + 1
                        iptadiss(i, imaxdiss(i)) = j
                    End If
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Base-10 logarithm by change of base from Math.Log, so 1e-4 gives -4. A zero argument gives
    ''' negative infinity and a negative one gives NaN.
    ''' </summary>
    Function Log10(ByRef X As Double) As Double
        Log10 = (Math.Log(X) / Math.Log(10.0#))
    End Function

    ''' <summary>
    ''' Calls the activity steps in a fixed order: the optional organic-charge step, the SIT table
    ''' on early iterations, humic binding, ion_str for xmu, act_coef for gamma, and kcorr to apply
    ''' gamma. Running act_coef before ion_str, or kcorr before act_coef, would use a stale xmu or
    ''' gamma.
    ''' </summary>
    Sub actvty()
        '******************************************************************************
        ' computes the activity factors
        ' calls the subroutine kcorr
        '******************************************************************************
        If (idom > 0 And idom < 4.5) Then
            Call GAU_cligz()
        End If
        ' The SIT table is built only while iter is at most 1, so it must exist before act_coef's
        ' Kkdav = 3 branch reads it on later iterations.
        If (iter <= 1 And Kkdav = 3) Then
            Call SIT_param()
        End If
        If SHM_Humoxcomplex > 0.5 Then Call SHM_BoundHSligand()
        Call ion_str()
        If (idom > 0 And idom < 4.5) Then
            Call GAU_clmact()
        End If
        Call act_coef()
        kcorr()
    End Sub

    ''' <summary>
    ''' Restores each aqueous constant from gk1 and then subtracts gamma, so repeated calls never
    ''' stack corrections; kcorr2 must have filled gk1 first. For example, gk1 = 4.0 with gamma 0.3
    ''' gives gk = 3.7.
    ''' </summary>
    Sub kcorr()
        '******************************************************************************
        ' corrects the equilibrium constants
        '******************************************************************************
        Dim i As Integer
        Dim nnm As Integer
        nnm = nn(1) + nn(2)
        For i = 1 To nnm
            gk(i) = gk1(i)
        Next i
        For i = 1 To nnm
            gk(i) = gk(i) - gamma(i)
        Next i
    End Sub

    ''' <summary>
    ''' Copies the constants of blocks 1 and 2 into gk1, reallocating it each time. Calling it after
    ''' kcorr would save already-corrected values as the base.
    ''' </summary>
    Sub kcorr2()
        '******************************************************************************
        ' saves the equilibrium constants before activity correction
        '******************************************************************************
        Dim i As Integer
        Dim nnm As Integer
        nnm = nn(1) + nn(2)
        ReDim gk1(nnm)
        For i = 1 To nnm
            gk1(i) = gk(i)
        Next i
    End Sub

    ''' <summary>
    ''' Recomputes aqueous concentrations from the constants and current logs, then sets the ionic
    ''' strength xmu to Σ c·z²/2. With isopt = 1, xmu is set to fions on the first iteration, and
    ''' later iterations leave it unchanged.
    ''' </summary>
    Sub ion_str()
        Dim ii As Integer
        Dim nn1 As Integer
        Dim id1 As Integer
        Dim id2 As Integer
        Dim csum As Double
        Dim z As Single
        Dim Cij As Double
        Dim gcij As Single
        Dim dj As Integer
        Dim i As Integer
        Dim j As Integer

        '******************************************************************************
        ' computes the ion strength
        ' stores the activities
        '******************************************************************************
        nn1 = nn(1) + nn(2)
        csum = 0
        dj = nn(1) + nn(2) + nn(3)
        ' Rows with idy from 1440000 to 1499999 are skipped in the concentration loop below; when
        ' idom is between 1 and 4 they take their concentration from GAU_composit instead.
        id1 = 1440000
        id2 = 1499999
        ' idypassfill runs here on the first iteration so that mIdypass exists before the loops
        ' below read it.
        If iter = 1 Then
            idypassfill(id1, id2)
        End If
        'Set ionic strength to Fions for isopt=1
        If isopt = 1 Then
            If iter = 1 Then
                xmu = fions
                Exit Sub
            End If
        Else
            For j = 1 To nn1
                If mIdypass(j) = False Then Continue For
                If idy(j) < id1 Or idy(j) > id2 Then
                    gcij = gk(j)
                    ' gc = gk + Σ a·gx over the row's nonzero columns listed in jpta, so pointer
                    ' must have run since a last changed.
                    For i = 1 To jmax(j)
                        gcij = CSng(gcij + a(j, jpta(j, i)) * gx(jpta(j, i)))
                    Next i
                    'Keep the log concentration between -200 and 300
                    If gcij < -200 Then
                        gc(j) = -200
                    ElseIf gcij > 300 Then
                        gc(j) = 300
                    Else
                        gc(j) = gcij
                    End If
                    ' The clamp keeps 10^gc inside the Double range; an unclamped log of 400, for
                    ' example, would overflow to infinity.
                    c(j) = 10 ^ gc(j)
                End If
            Next j

            'Adjust concentrations for gases with partial pressure > 0
            For j = nn1 + 1 To dj
                ' Third-block rows with a positive aqflag take gc = -(gamma + aqflag) instead of a
                ' mass-action value. For example, gamma 0.1 and aqflag 3.5 give gc = -3.6.
                If aqflag(j) > 0 Then
                    gc(j) = -(gamma(j) + aqflag(j))
                    c(j) = 10 ^ gc(j)
                End If
            Next j

            'Modify concentrations for composites of organics if used
            If idom > 0.5 And idom < 4.5 Then
                For ii = 1 To nn1
                    If idy(ii) >= id1 And idy(ii) <= id2 Then
                        GAU_composit(ii, GAU_Gclig)
                        gc(ii) = GAU_Gclig
                        c(ii) = 10 ^ GAU_Gclig
                    End If
                Next ii
            End If

            ' Sums over the aqueous rows and the third block; third-block rows count only when
            ' their aqflag is positive, and uncharged rows add nothing.
            For j = 1 To dj
                If j > nn1 And aqflag(j) <= 0 Then GoTo Ljump1000
                If (spcz(j) = 0) Then GoTo Ljump1000
                z = spcz(j) ' the DOM branches below jump past the z assignment at LJump1
                ' Organics in the GAU_Idclf to GAU_Idcll range with variable charge add c/GAU_Domr
                ' with their spcz charge. With a fixed charge they go to LJump1, where the False
                ' flag set by idypassfill drops them.
                If (idy(j) >= GAU_Idclf And idy(j) <= GAU_Idcll) Then 'for charged organics
                    If GAU_Domchrg <> "VARIABLE" Then GoTo LJump1
                    Cij = c(j) / GAU_Domr
                    GoTo LJump3
                End If
                If (idy(j) >= id1 And idy(j) <= id2) Then 'for variable organic charge
                    If GAU_Domchrg = "VARIABLE" Then
                        Cij = c(j) / GAU_Domr
                        GoTo LJump3
                    End If
                End If
LJump1:
                If (mIdypass(j) = False) Then GoTo Ljump1000
                z = spcz(j)
                'charge of the multi-protic organics
                If ((idy(j) >= 1101 And idy(j) <= 1199) Or _
                 (idy(j) >= 11000000 And idy(j) <= 11999999)) Then
                    ' Charges in these organic ranges are scaled by SHM_DissFArat and by the
                    ' non-gel share 1 - SHM_Gelfraction(6). For example, charge -2 with a ratio of
                    ' 0.5 and no gel counts as -1.
                    z = CSng(spcz(j) * SHM_DissFArat * (1 - SHM_Gelfraction(6)))
                End If
                Cij = c(j)
LJump3:
                csum = csum + Cij * z * z
Ljump1000:
            Next j
            ' Worked case: 0.01 of a 2+ ion with 0.02 of a 1- ion gives 0.01·4 + 0.02·1 = 0.06, so
            ' xmu = 0.03.
            xmu = csum / 2
            ' An ionic strength above 4 is replaced by tis when Kkdav is below 3 and by 10 when
            ' Kkdav is 3.
            If xmu > 4 And Kkdav < 3 Then
                xmu = tis
            ElseIf xmu > 4 And Kkdav = 3 Then
                xmu = 10
            End If
        End If
        '******************************************************************************
    End Sub

    ''' <summary>
    ''' Sets gamma from xmu. Charged rows flagged in mIdypass across all six blocks get a Davies
    ''' value, and neutral aqueous rows get 0.1·xmu. When Kkdav is 3 or 2, SIT or extended
    ''' Debye-Huckel values then overwrite gamma for the rows they cover. Humic rows use a charge
    ''' scaled by SHM_Actfraction, which the first loop updates.
    ''' </summary>
    Sub act_coef()
        Dim sitdh As Double
        Dim s As Double
        Dim daviesterm As Double
        Dim i As Integer
        Dim ii As Integer
        Dim nn1 As Integer
        Dim nn2 As Integer
        Dim id1 As Integer
        Dim id2 As Integer
        Dim ij As Integer
        Dim jz As Integer
        Dim zeff As Single

        'This subroutine computes the activity coefficients :
        ' Davies equation, extended Debye-Huckel equation and specific interaction theory
        '******************************************************************************
        For ij = 6 To 11
            ' For idom 5 after iteration 5, a dissolved humic fraction ij gets SHM_Actfraction = c
            ' of the row with id (ij+11)·100+99 divided by the total of column SHM_M1398(ij),
            ' capped at 1; ij = 6, for example, looks up id 1799. All other cases use 1.
            If idom = 5 And Not SHM_M1398(ij) = 0 And iter > 5 And SHM_HFAstate(ij) = "Dissolved" Then
                jz = (ij + 11) * 100 + 99
                iadyy(jz)
                If c(iady) < t(SHM_M1398(ij)) Then
                    SHM_Actfraction(ij) = c(iady) / t(SHM_M1398(ij))
                Else
                    SHM_Actfraction(ij) = 1
                End If
            Else
                SHM_Actfraction(ij) = 1
            End If
        Next ij

        nn1 = nn(1) + nn(2)
        nn2 = nn1 + nn(3) + nn(4) + nn(5) + nn(6)
        id1 = 1440000
        id2 = 1499999

        s = Math.Sqrt(xmu)
        ' daviesterm = √I/(1+√I) - DaviesB·I; for example, xmu = 0.01 gives s = 0.1 and a first
        ' part of 0.1/1.1 ≈ 0.0909.
        daviesterm = (s / (1 + s)) - (DaviesB * xmu)
        ' ReDim Preserve keeps the existing flags and adds False entries, so rows beyond the size
        ' set by idypassfill get no correction here.
        If nn2 > UBound(mIdypass, 1) Then
            ReDim Preserve mIdypass(nn2)
        End If
        For i = 1 To nn2
            If mIdypass(i) = True Then
                If spcz(i) = 0 Then
                    gamma(i) = 0
                Else
                    gamma(i) = -aa * spcz(i) * spcz(i) * daviesterm
                    ' The humic index comes from the leading two digits of idy minus 11. For
                    ' example, idy 1811 or 18110000 gives 18 - 11 = 7, inside the 6 to 11 range of
                    ' the first loop.
                    If (((idy(i) >= 1711) And (idy(i) <= 1798)) Or _
                    ((idy(i) >= 1811) And (idy(i) <= 1898)) Or _
                    ((idy(i) >= 1911) And (idy(i) <= 1998)) Or _
                    ((idy(i) >= 2011) And (idy(i) <= 2098)) Or _
                    ((idy(i) >= 2111) And (idy(i) <= 2198)) Or _
                    ((idy(i) >= 2211) And (idy(i) <= 2298)) Or _
                    ((idy(i) >= 17000000) And (idy(i) <= 22999999))) Then
                        'extract the humic compound number from the idy designator
                        jz = CInt(Left(Trim(Str(idy(i))), 2)) - 11
                        ' Only dissolved fractions are corrected, using zeff = z·SHM_Actfraction.
                        ' For example, charge -4 at fraction 0.5 acts as -2, a quarter of the full
                        ' z² term.
                        If (SHM_HFAstate(jz) = "Dissolved") Then
                            zeff = CSng(spcz(i) * SHM_Actfraction(jz))
                            gamma(i) = -aa * zeff * zeff * daviesterm
                        Else
                            gamma(i) = 0
                        End If
                    End If
                End If
            End If
        Next i
        ' Neutral aqueous rows outside the humic ranges get 0.1·xmu, e.g. 0.05 at xmu = 0.5,
        ' replacing the zero set above.
        For i = 1 To nn1
            If (idy(i) > 1700 And idy(i) < 2299) Then
                GoTo NextOnei
            End If
            If (idy(i) >= 17000000 And idy(i) <= 22999999) Then GoTo NextOnei
            If (mIdypass(i) = False) Then GoTo NextOnei
            If (spcz(i) = 0) Then
                'solutes lacking a charge value
                gamma(i) = (0.1 * xmu)
            End If
NextOnei:
        Next i
        ' specific interaction theory if kkdav=3
        If Kkdav = 3 Then
            Dim gam1(nn1) As Double
            For i = 1 To nn1
                Array.Clear(gam1, 0, gam1.Length)
                If (idy(i) > 1700 And idy(i) < 2299) Then
                    GoTo NextOneA
                End If
                If (idy(i) >= 17000000 And idy(i) <= 22999999) Then
                    GoTo NextOneA
                End If
                If (mIdypass(i) = False) Then
                    GoTo NextOneA
                End If
                sitdh = -aa * spcz(i) * spcz(i) * s / (1 + 1.5 * s)
                For ii = 1 To nn1
                    gam1(i) = gam1(i) + sitparam(i, ii) * c(ii)
                Next ii
                gamma(i) = (sitdh + gam1(i))
NextOneA:
            Next i
        End If

        ' extended Debye-Huckel equation if kkdav=2
        If Kkdav = 2 Then
            For i = 1 To nn2
                If (idy(i) > 1700 And idy(i) < 2299) Then
                    GoTo TwoC
                End If
                If (idy(i) >= 17000000 And idy(i) <= 22999999) Then
                    GoTo TwoC
                End If
                If (mIdypass(i) = False) Then
                    GoTo TwoC
                End If
                If (spcz(i) = 0 Or dha(i) = 0) Then GoTo TwoC
                ' Rows lacking a charge or a dha value keep their earlier gamma; the others get
                ' -aa·z²·√I/(1 + bb·dha·√I) + dhb·xmu, overriding the Davies result.
                gamma(i) = -aa * spcz(i) * spcz(i) * s / (1 + bb * dha(i) * s) + dhb(i) * xmu
TwoC:
            Next i
        End If
    End Sub

    ''' <summary>
    ''' For each of the SHM_Humoxcomplex sets, the first pass finds the group of 8 whose listed
    ''' species have the largest summed concentration and records that group's components. The
    ''' second pass uses the resulting per-unit ratio Actaveig to build per-column shares in
    ''' SHM_Fractnsb and the running sums that set SHM_Fractdiss.
    ''' </summary>
    Public Sub SHM_BoundHSligand()
        Dim actBS(10, 8) As Double
        Dim actBSligandnHS(10, 8) As Double
        Dim Actaveigbound As Double
        Dim icalchs(10) As Double
        Dim Actigsub(10) As Double
        Dim Actaveig(10) As Double
        Dim Bhilb As Double
        Dim Bhibound As Double
        Dim Lig2nsite As Double
        Dim subner As Double
        Dim sumH As Double
        Dim nligsh As Integer
        Dim nligbssit As Integer
        Dim nsubner As Integer
        Dim isub As Integer
        Dim ib As Integer
        Dim lsol As Integer
        Dim kj As Integer
        Dim nn2 As Integer
        Dim idyhbound(10, 4) As Integer
        'Computes the amount of ligand bound to the humic substances
        nn2 = nn(1) + nn(2)
        ' SHM_Fractnsb is reallocated, and therefore zeroed, on every call before the per-column
        ' shares are added to it.
        ReDim SHM_Fractnsb(nnn)

        ' The first pass sums c over rows whose ids appear in SHM_Idyh for each group, keeps the
        ' largest sum in Actigsub, and stores that group's SHM_Comp2 ids in idyhbound.
        For nligbssit = 1 To SHM_Humoxcomplex
            For nsubner = 1 To 8
                For isub = 1 To SHM_Hetsitei
                    ' A zero id ends the group early, jumping past both the comparison and the
                    ' reset of icalchs.
                    If SHM_Idyh(nligbssit, nsubner, isub) = 0 Then GoTo BoundS
                    For kj = 1 To nn2
                        If idy(kj) = SHM_Idyh(nligbssit, nsubner, isub) Then
                            icalchs(nligbssit) = icalchs(nligbssit) + c(kj)
                        End If
                    Next kj
                Next isub
                If icalchs(nligbssit) > Actigsub(nligbssit) Then
                    Actigsub(nligbssit) = icalchs(nligbssit)
                    For isub = 1 To SHM_Hetsitei
                        idyhbound(nligbssit, isub) = SHM_Comp2(nligbssit, nsubner, isub)
                    Next isub
                End If
                icalchs(nligbssit) = 0
BoundS:
            Next nsubner

            'total of the bound ligand species
            Bhilb = 0
            For isub = 1 To SHM_Hetsitei
                For lsol = 1 To nnn
                    If idx(lsol) = idyhbound(nligbssit, isub) Then
                        Bhilb = t(lsol) + Bhilb
                    End If
                Next lsol
            Next isub
            ' Actaveig is the largest group sum per unit of the recorded components' totals; for
            ' example, 2e-5 over 1e-4 gives 0.2. With no recorded total it is set to 1000.
            If Bhilb > 0 Then
                Actaveig(nligbssit) = Actigsub(nligbssit) / Bhilb
            Else
                Actaveig(nligbssit) = 1000
            End If
        Next nligbssit

        For nligbssit = 1 To SHM_Humoxcomplex
            Actaveigbound = Actigsub(nligbssit)
            For nsubner = 1 To 8
                Bhilb = 0
                For isub = 1 To SHM_Hetsitei
                    ' nligsh is overwritten for each site, so after the inner loop it reflects
                    ' only the group's last site. A value of 0 means that site's component is the
                    ' recorded one, whose actBS is the largest sum.
                    If SHM_Comp2(nligbssit, nsubner, isub) = idyhbound(nligbssit, isub) Then
                        actBS(nligbssit, nsubner) = Actaveigbound
                        nligsh = 0
                    ElseIf SHM_Idyh(nligbssit, nsubner, isub) = 0 Then
                        nligsh = 1
                    Else
                        nligsh = 2
                        For kj = 1 To nn2
                            If idy(kj) = SHM_Idyh(nligbssit, nsubner, isub) Then
                                actBS(nligbssit, nsubner) = actBS(nligbssit, nsubner) + c(kj)
                                subner = c(kj)
                            End If
                        Next kj
                        For ib = 1 To nnn
                            If idx(ib) = SHM_Comp2(nligbssit, nsubner, isub) Then
                                Bhilb = Bhilb + t(ib)
                                'bound ligand less the complexed ligand
                                Bhibound = (Actaveig(nligbssit) * t(ib) - subner) / t(ib)
                                ' For example, Actaveig 0.5, t = 1e-4 and subner = 2e-5 give (5e-5
                                ' - 2e-5)/1e-4 = 0.3; negative results are floored at zero.
                                If Bhibound < 0 Then
                                    Bhibound = 0
                                End If
                                SHM_Fractnsb(ib) = SHM_Fractnsb(ib) + Bhibound
                            End If
                        Next ib
                    End If
                Next isub
                If nligsh = 0 Then
                    actBSligandnHS(nligbssit, nsubner) = 0
                Else
                    ' For groups other than the recorded one, the remainder is Actaveig times the
                    ' group's component totals minus their summed concentration, and that
                    ' concentration is added to Actigsub.
                    actBSligandnHS(nligbssit, nsubner) = Actaveig(nligbssit) * Bhilb - actBS(nligbssit, nsubner)
                    Actigsub(nligbssit) = Actigsub(nligbssit) + actBS(nligbssit, nsubner)
                End If
                Lig2nsite = Lig2nsite + actBSligandnHS(nligbssit, nsubner)
            Next nsubner

            For ib = 1 To nnn
                ' Columns with idx between 1111 and 1189 that belong to no group are counted as
                ' bound at the ratio Actaveig.
                If idx(ib) > 1110 And idx(ib) < 1190 Then
                    For nsubner = 1 To 8
                        For isub = 1 To SHM_Hetsitei
                            If idx(ib) = SHM_Comp2(nligbssit, nsubner, isub) Then
                                GoTo rehs2
                            End If
                        Next isub
                    Next nsubner
                    Lig2nsite = Lig2nsite + Actaveig(nligbssit) * t(ib)
                    SHM_Fractnsb(ib) = SHM_Fractnsb(ib) + Actaveig(nligbssit)
                End If
rehs2:
            Next ib
            ' Worked case for the closing ratio: SHM_Sitconcfa = 1e-3, Lig2nsite = 2e-4 and sumH =
            ' 3e-4 give (1e-3 - 2e-4 - 3e-4)/1e-3 = 0.5.
            sumH = Actigsub(nligbssit) + sumH
        Next nligbssit

        'dissociated fraction of the sites (Perdue and Lytle 1983)
        SHM_Fractdiss = (SHM_Sitconcfa - Lig2nsite - sumH) / SHM_Sitconcfa
    End Sub

    ''' <summary>
    ''' Eliminates each fixed column by Gauss-Jordan steps, walking the dependent rows backward from
    ''' the end of block 4. For each row it swaps the chosen column into the last free position,
    ''' records the pair in idepend, and clears that column from every row above in a, B, t and gk.
    ''' It needs nxf and the arrays from solid, with idyfxer(ip) being the row id paired with
    ''' Idfixed(ip).
    ''' </summary>
    Public Sub AqTransform(ByRef Idfixed() As Integer, ByRef idyfxer() As Integer)
        Dim tchange As Double
        Dim iii As Integer
        Dim i As Integer
        Dim j As Integer
        Dim ill As Integer
        Dim ij As Integer
        Dim iq As Integer
        Dim io As Integer
        Dim ip As Integer
        Dim m As Integer
        Dim jm As Integer

        '******************************************************************************
        ' Gauss Jordan elimination
        ' transforms the independent variables to dependent variables
        '******************************************************************************
        j = nn(1) + nn(2) + nn(3) + nn(4) + 1
        For io = 1 To nxf
            ' iq fills idepend from the bottom, and jm counts down from nnn, so the k-th fixed
            ' column ends at position nnn - k + 1.
            iq = nxf - io + 1
            j = j - 1
            For ip = 1 To nxf
                ' Finds the chosen column for row j by matching that row's id in idyfxer.
                If idy(j) = idyfxer(ip) Then
                    iadxx(Idfixed(ip))
                    m = iadx
                End If
            Next ip
            jm = nnn - io + 1
            Call excol(m, jm)
            idepend(iq, 1) = idy(j)
            idepend(iq, 2) = idx(jm)
            idepend(iq, 3) = 4
            ' The first nn(4) steps handle block-4 rows and are tagged 4; later steps reach block
            ' 3 and are tagged 3.
            If (io > nn(4)) Then
                idepend(iq, 3) = 3
            End If
            iii = jm - 1
            ij = j - 1
            ' Only rows above the pivot and columns left of jm are updated, so rows and columns
            ' already placed at the end stay as they are.
            For i = 1 To ij
                For ill = 1 To iii
                    If (Math.Abs(B(j, ill)) > 0 And Math.Abs(B(i, jm)) > 0) Then
                        ' Elimination update: for example, pivot 2, a(i,jm) = 1 and a(j,ill) = 4
                        ' subtract 4·1/2 = 2 from a(i,ill). B is skipped when either factor is
                        ' zero, and a is skipped when either factor is at or below R0min.
                        B(i, ill) = B(i, ill) - (B(j, ill) * B(i, jm) / B(j, jm))
                    End If
                    If (Math.Abs(a(j, ill)) > R0min And Math.Abs(a(i, jm)) > R0min) Then
                        a(i, ill) = a(i, ill) - (a(j, ill) * a(i, jm) / a(j, jm))
                    End If
                Next ill
            Next i
            For ill = 1 To iii
                If B(j, jm) <> 0 Then
                    tchange = B(j, ill) * t(jm) / B(j, jm)
                Else
                    tchange = 0
                End If
                ' Column ill loses B(j,ill)·t(jm)/B(j,jm) from its total, and a zero B pivot
                ' leaves the totals unchanged.
                t(ill) = t(ill) - tchange
            Next ill
            For i = 1 To ij
                If a(j, jm) <> 0 Then
                    ' Log constants follow the same row operation: gk(i) drops by
                    ' a(i,jm)·gk(j)/a(j,jm). For example, gk(j) = -8 with a(i,jm) = 1 and pivot 2
                    ' raises gk(i) by 4.
                    gk(i) = gk(i) - a(i, jm) * gk(j) / a(j, jm)
                End If
            Next i
        Next io
    End Sub

    ''' <summary>
    ''' Reallocates mIdypass over all six blocks, marks every row True, then clears the flag for
    ''' fixed id ranges, for the range passed in, and for names ending in "D" or "(s)". The ReDim
    ''' discards earlier flags, so each call rebuilds the whole set.
    ''' </summary>
    Sub idypassfill(ByRef id1 As Integer, ByRef id2 As Integer)
        Dim dsum As Integer
        Dim i As Integer

        dsum = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)
        ReDim mIdypass(dsum)
        'Species that get no activity correction are set to False
        For i = 1 To dsum
            mIdypass(i) = True
            If idy(i) >= 127 And idy(i) <= 129 Then mIdypass(i) = False
            If idy(i) >= 1601 And idy(i) <= 1699 Then mIdypass(i) = False
            If idy(i) >= 1090 And idy(i) <= 1092 Then mIdypass(i) = False
            If idy(i) = 1100 Or idy(i) = 1340 Then mIdypass(i) = False
            If idy(i) >= 1301 And idy(i) <= 1364 Then mIdypass(i) = False
            If idy(i) = 1401 Then mIdypass(i) = False
            If idy(i) = 1799 Or idy(i) = 1899 Or idy(i) = 1999 Or idy(i) = 2099 Or idy(i) = 2199 Or idy(i) = 2299 Then mIdypass(i) = False
            If idy(i) = 2 Then mIdypass(i) = False
            ' Right on a name shorter than the count returns the whole string, so short names are
            ' compared whole.
            If Right(namn(i), 1) = "D" Or Right(namn(i), 3) = "(s)" Then
                mIdypass(i) = False
            End If
            If (idy(i) >= 1270000 And idy(i) <= 1299999) Then mIdypass(i) = False
            If (idy(i) >= 16010000 And idy(i) <= 16999999) Then mIdypass(i) = False
            If (idy(i) >= 9990000 And idy(i) <= 9999999) Then mIdypass(i) = False
            If (idy(i) >= 13010000 And idy(i) <= 13649999) Then mIdypass(i) = False
            If (idy(i) >= 17990000 And idy(i) <= 17999999) Then mIdypass(i) = False
            If (idy(i) >= 18990000 And idy(i) <= 18999999) Then mIdypass(i) = False
            If (idy(i) >= 19990000 And idy(i) <= 19999999) Then mIdypass(i) = False
            If (idy(i) >= 20990000 And idy(i) <= 20999999) Then mIdypass(i) = False
            If (idy(i) >= 21990000 And idy(i) <= 21999999) Then mIdypass(i) = False
            If (idy(i) >= 22990000 And idy(i) <= 22999999) Then mIdypass(i) = False
            If (idy(i) >= GAU_Idclf And idy(i) <= GAU_Idcll) Then mIdypass(i) = False
            ' The caller's range is cleared last; ion_str and SIT_param both pass 1440000 to
            ' 1499999.
            If (idy(i) >= id1 And idy(i) <= id2) Then mIdypass(i) = False
        Next i
    End Sub

    ''' <summary>
    ''' Fills sitparam for every pair of rows that both pass the humic-range and mIdypass tests,
    ''' using a charge rule. It then overwrites symmetric entries with values read from sit_eta.txt
    ''' in Rundirectory2, using fixed file number 34 and stopping at end of file or after 4000
    ''' records.
    ''' </summary>
    Sub SIT_param()
        'Fills the matrix of specific ion interaction (SIT) coefficients
        Dim nnt, nni, nnk, nnl As Integer
        Dim j As Integer
        Dim id1, id2 As Integer
        Dim sitcoef, zsum, sge As Single
        Dim sitx, sity As String
        nnt = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)
        ' sitparam is reallocated on each call, so entries for skipped rows stay zero unless the
        ' file supplies them.
        ReDim sitparam(nnt, nnt)
        Dim sitread(nnt, nnt) As Boolean
        id1 = 1440000
        id2 = 1499999
        If (iter <= 1) Then
            Call idypassfill(id1, id2)
        End If
        For nni = 1 To nnt
            If (idy(nni) > 1700 And idy(nni) < 2299) Then
                'Discard composite species
                GoTo NextOneK
            End If
            If (idy(nni) >= 17000000 And idy(nni) <= 22999999) Then
                GoTo NextOneK
            End If
            If (mIdypass(nni) = False) Then
                GoTo NextOneK
            End If
            For nnk = 1 To nnt
                If (idy(nnk) > 1700 And idy(nnk) < 2299) Then
                    GoTo NextOneL
                End If
                If (idy(nnk) >= 17000000 And idy(nnk) <= 22999999) Then
                    GoTo NextOneL
                End If
                If (mIdypass(nnk) = False) Then
                    GoTo NextOneL
                End If
                'default coefficient from the charges of both species
                If (spcz(nni) * spcz(nnk) >= 0) Then
                    ' Pairs with like or zero charges get 0. Opposite charges use zsum = z1 + z2,
                    ' giving 0.15·(zsum+1) when zsum is negative and 0.2 + 0.2·(zsum-1) otherwise.
                    ' For example, +2 with -1 gives 0.2, +1 with -1 gives 0, and +1 with -3 gives
                    ' -0.15.
                    sitparam(nni, nnk) = 0
                Else
                    zsum = spcz(nni) + spcz(nnk)
                    If zsum < 0 Then
                        sitparam(nni, nnk) = 0.15 * (zsum + 1)
                    Else
                        sitparam(nni, nnk) = 0.2 + 0.2 * (zsum - 1)
                    End If
                End If
NextOneL:
            Next nnk
NextOneK:
        Next nni
        'Input file of specific ion interaction values
        FileOpen(34, Rundirectory2 + "\" & "sit_eta" & ".txt", OpenMode.Input)
        ' FileOpen raises an error if the file is missing; each record is read as two species
        ' names, a coefficient and one more value, in that order.
        For j = 1 To 4000
            If (EOF(34)) Then
                GoTo noreading
            End If
            Input(34, sitx)
            Input(34, sity)
            Input(34, sitcoef)
            Input(34, sge)
            For nni = 1 To nnt
                ' Only the first row whose namn matches each name is filled, because the jump to
                ' sgskip leaves both loops at once. File values override the charge rule even for
                ' rows the first pass skipped.
                If (sitx = namn(nni)) Then
                    For nnl = 1 To nnt
                        If (sity = namn(nnl)) Then
                            'fill in both terms of the SIT coefficient matrix
                            sitparam(nni, nnl) = sitcoef
                            sitread(nni, nnl) = True
                            sitparam(nnl, nni) = sitcoef
                            sitread(nnl, nni) = True
                            GoTo sgskip
                        End If
                    Next nnl
                End If
            Next nni
sgskip:
        Next j
noreading: 'end of file
        FileClose(34)
    End Sub
End Module
