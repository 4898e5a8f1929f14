' Reads one problem from the input file already open as file 1 into the module's shared arrays and
' flags, then calls intype. The header line sets cumulative format flags that decide which
' optional fields are read. Database names come next and are opened as files 2, 3 and 4. Component
' records then fill Idx, T, Gx and X and are matched against the component database. Species
' reactions are read from file 2 in five groups. Any failure sets Ierr, calls Erreur and leaves
' the routine, and an input file already at its end returns xstop = "y".
Option Strict Off
Option Explicit On

Partial Module modMaindrive

    ''' <summary>
    ''' Every Input on file 1 moves through the file in strict order, so each optional field must be
    ''' read, or skipped, exactly as the header flags say. Otherwise every later value shifts into
    ''' the wrong variable.
    ''' </summary>
    Public Sub inputt(ByRef xstop As String)
        '***********************************************************************
        'THE PURPOSE OF THIS SUBROUTINE IS TO READ IN DATA FROM THE INPUT
        '(I=I) FILE
        '***********************************************************************

        Dim k, kk, j, ncomp, idd, idet, ipfet, spid As Integer
        Dim reguessflag, compname, dissolvedflag, clt, clu, spname As String
        Dim logguess, tempc As Single
        Dim nmatched As Integer
        Dim stx As Double
        Dim totconc As Double
        Dim nj, nl, neo, id1, id2, mn, i As Integer
        Dim vmt20, vmt21, vmt23, vmt25 As Boolean
        Dim workdummy As Object
        Dim DaO As Object
        Dim DP As Single
        Dim pebl As Single
        Dim blmtoxmode, lden As String
        Dim subx, isub As Integer
        Dim logk, charge, dhval, maxgkval, dhaval, dhbval, alkfctval As Single
        Dim valsfrom As String
        Dim compdabase, thermodabase As String
        Dim blmdabase, blmendpoint As String
        Dim strsurf As Double
        Dim charge2, remapped As Boolean
        Dim igamc, compid, iadsorb, row998, row999, ncomprecords, ilimit, ihi, ionslot, lastcomp, compcount, kc As Integer
        Dim coef(12) As Single
        Dim jdx(12) As Integer
        Dim isoname(10) As String
        Dim Namemm() As String
        ReDim Namemm(120)
        Dim comprefix() As String
        ReDim comprefix(120)
        Dim hasid2 As Boolean
        Dim vmt24 As Boolean
        Dim dbcompid() As Integer
        ReDim dbcompid(360)
        Dim Namedb() As String
        ReDim Namedb(360)
        Dim dbcharge() As Single
        ReDim dbcharge(360)
        Dim dbdha() As Single
        ReDim dbdha(360)
        Dim dbdhb() As Single
        ReDim dbdhb(360)
        Dim dbgfw() As Single
        ReDim dbgfw(360)

        mSweep = Nothing
        mOnlymultioption = Nothing

        blmtoxmode = "n"
        lden = "n"

        SC_FhHioption = False


        Tttorigflag = 0

        Concval = 1.0E-300

        Iso_elcount = 0

        Minsatval = -500.0
        Maxsatval = 500.0


        ' The first 14 values of deftempar.dat are read and discarded, and the 15th becomes
        ' DaviesB.
        FileOpen(35, "deftempar.dat", OpenMode.Input)

        For i = 1 To 14
            Input(35, workdummy)
        Next i


        Input(35, DaviesB)
        FileClose(31)
        FileClose(35)
        vmt25 = False
        vmt24 = False


        DL_Diffuse = False


        vmt21 = False

        mCalledfromintype = False

        DL_PermanentSurf = False


        Array.Clear(Aqflag, 0, Aqflag.Length)

        Array.Clear(mAdabase, 0, mAdabase.Length)
        Array.Clear(mCounterdabase, 0, mCounterdabase.Length)

        Array.Clear(DL_Counterionvalue, 0, DL_Counterionvalue.Length)

        ' The run directory is made current before anything else happens, because the database
        ' names read below are opened as they stand.
        If D2exist = True Then ChDrive(Driv2)
        ChDir(Rundirectory2)

        ' At the end of file 1 there is no problem left to read, so the caller gets xstop = "y"
        ' and nothing else is changed beyond the resets above.
        If EOF(1) Then
            xstop = "y"
            Exit Sub
        End If

        Input(1, workdummy)

        Vmt71 = False
        Vmt72 = False
        Vmt60 = False
        Vmt70 = False
        Vmt73 = False

        ' The header strings differ only in their version text and in trailing spaces, so the
        ' three variants ending in zero, one or two spaces each set a different set of flags. Each
        ' later header sets every flag of the headers before it plus at least one more, which
        ' means a test on one flag also covers all newer formats.
        If workdummy = "Visual MINTEQ 2.0 input file " Or workdummy = "Visual MINTEQ 2.1 input file" Or workdummy = "Visual MINTEQ 2.2 input file" Or workdummy = "Visual MINTEQ 2.3 input file" Or workdummy = "Visual MINTEQ 2.4 input file" Or workdummy = "Visual MINTEQ 2.5 input file" Or workdummy = "Visual MINTEQ 2.6 input file" Or workdummy = "Visual MINTEQ 3.0 input file" Or workdummy = "Visual MINTEQ 3.0 input file " Or workdummy = "Visual MINTEQ 3.0 input file  " Or workdummy = "Visual MINTEQ 3.1 input file" Then vmt20 = True
        If workdummy = "Visual MINTEQ 2.1 input file" Or workdummy = "Visual MINTEQ 2.2 input file" Or workdummy = "Visual MINTEQ 2.3 input file" Or workdummy = "Visual MINTEQ 2.4 input file" Or workdummy = "Visual MINTEQ 2.5 input file" Or workdummy = "Visual MINTEQ 2.6 input file" Or workdummy = "Visual MINTEQ 3.0 input file" Or workdummy = "Visual MINTEQ 3.0 input file " Or workdummy = "Visual MINTEQ 3.0 input file  " Or workdummy = "Visual MINTEQ 3.1 input file" Then vmt21 = True
        If workdummy = "Visual MINTEQ 2.3 input file" Then vmt23 = True
        If workdummy = "Visual MINTEQ 2.4 input file" Then
            vmt23 = True
            vmt24 = True
        End If
        If workdummy = "Visual MINTEQ 2.5 input file" Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
        End If
        If workdummy = "Visual MINTEQ 2.6 input file" Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
            Vmt60 = True
        End If
        If workdummy = "Visual MINTEQ 3.0 input file" Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
            Vmt60 = True
            Vmt70 = True
        End If
        If workdummy = "Visual MINTEQ 3.0 input file " Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
            Vmt60 = True
            Vmt70 = True
            Vmt71 = True
        End If
        If workdummy = "Visual MINTEQ 3.0 input file  " Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
            Vmt60 = True
            Vmt70 = True
            Vmt71 = True
            Vmt72 = True
        End If
        If workdummy = "Visual MINTEQ 3.1 input file" Then
            vmt23 = True
            vmt24 = True
            vmt25 = True
            Vmt60 = True
            Vmt70 = True
            Vmt71 = True
            Vmt72 = True
            Vmt73 = True
        End If

        ' For these headers one more line follows the header and is skipped before the database id
        ' is read.
        If workdummy = "Visual MINTEQ input file " Or vmt20 = True Then Input(1, workdummy)
        Input(1, idd)
        Input(1, workdummy)
        Input(1, thermodabase)
        Dbnamecheck(thermodabase, idd)
        Input(1, Sdabase)
        Dbnamecheck(Sdabase, idd)

        Input(1, compdabase)

        Dbnamecheck(compdabase, idd)

        Input(1, Odabase)

        Dbnamecheck(Odabase, idd)

        Input(1, workdummy)

        ' Files 2, 3 and 4 are closed before they are reopened, because the same file numbers are
        ' reused on every problem read.
        FileClose(2)
        FileClose(3)
        FileClose(4)
        ' After Dbnamecheck, a name equal to "no" for the component, thermodynamic or third
        ' database stops the run with error 14, before any file is opened.
        If compdabase = "no" Or thermodabase = "no" Or Sdabase = "no" Then
            Ierr = 14
            Call Erreur()
            Exit Sub
        Else
            FileOpen(3, compdabase, OpenMode.Input)
            FileOpen(2, thermodabase, OpenMode.Input)
            FileOpen(4, Sdabase, OpenMode.Input)

        End If

        ' The block of result-listing criteria is optional. If its label is missing, workdummy
        ' already holds the temperature, and Concval, Minsatval and Maxsatval keep the defaults
        ' set at the top.
        If TypeOf workdummy Is String Then
            If workdummy = "Criteria for results listings:" Then
                Input(1, Concval)
                Input(1, Minsatval)
                Input(1, Maxsatval)
                Input(1, workdummy)
            End If
        End If

        ' The temperature arrives as a loosely typed value and is converted here, because Option
        ' Strict is off.
        tempc = workdummy
        Input(1, workdummy)
        Input(1, Fions)
        Input(1, DaO)
        ' The offset here is 273.16, not 273.15. At 25 degrees Tempk is 298.16, so the numerator
        ' of Vh is 0 and the temperature correction term is zero.
        Tempk = tempc + 273.16
        clt = workdummy
        Vh = ((298.16 - Tempk) / (298.16 * Tempk * Vhc * Rj * 0.001))


        Input(1, Icoralk)
        Input(1, Idom)
        Input(1, mIcharg)

        Input(1, Iprint)
        Input(1, ilimit)
        Input(1, mIsolidoption)
        Input(1, Isopt)
        Input(1, iadsorb)
        ' When Kkdav already holds a value above 0.5, that value is kept and this field is read
        ' into igamc only to stay in step with the file.
        If (Kkdav > 0.5) Then
            Input(1, igamc)
        Else
            Input(1, Kkdav)
        End If
        Input(1, Kkthr)
        Input(1, mIsweep)
        Input(1, idet)
        If mMprob < 2 Then
            mDet = idet
        End If
        mDet = 1

        Input(1, ihi)

        ' A nonzero ihi switches on the finite adsorption option and sizes Gk_Orig2 to 4000
        ' entries, the same limit placed on j in the species loop.
        If ihi >= 1 Then
            SC_AdsorptionFiniteOption = True
            ReDim Gk_Orig2(4000)
        End If

        If mIsolidoption = 1 Then
            Input(1, workdummy)
            Input(1, mLsratio)
        End If
        ' Each ilimit code picks an iteration limit, for example code 3 gives 2000. A value
        ' outside 0 to 4 leaves Itmax as it was.
        If ilimit = 0 Then Itmax = 200
        If ilimit = 1 Then Itmax = 100
        If ilimit = 2 Then Itmax = 500
        If ilimit = 3 Then Itmax = 2000
        If ilimit = 4 Then Itmax = 5000

        If iadsorb = 1 Then
            Chargeoption = True
        Else
            Chargeoption = False
        End If
        If Kkdav = 2 Then
            clu = "Debye-Hückel equation"
        ElseIf Kkdav = 1 Then
            clu = "Davies equation"
        ElseIf Kkdav = 3 Then
            clu = "Specific ion interaction theory (SIT)"
        End If

        ' The "Electron activity" label is optional. When it is present, it and the three fields
        ' after it are read and ignored, and the field read next is mMulgen.
        Input(1, workdummy)
        If workdummy = "Electron activity" Then
            Input(1, workdummy)
            Input(1, workdummy)
            Input(1, workdummy)
        End If

        ' mUvalue and mUvalue2 are resized to one slot per problem, 0 to mNprob. Sweep information
        ' is read only when mMulgen is not empty.
        Input(1, mMulgen)
        Input(1, mNprob)
        mn = mNprob
        ReDim mUvalue(mNprob)
        ReDim mUvalue2(mNprob)
        If Len(mMulgen) Then ReadSweepInformation(workdummy, mn)

        ' Idom selects which reader consumes the next block of file 1: 1 to 4 use GAU_ReadParam, 5
        ' uses SHM_ReadParam and 6 uses NICA_ReadParam. Any of them can set Ierr = 14, which is
        ' checked just below.
        If Idom > 0 And Idom < 4.5 Then GAU_ReadParam()

        If Idom = 5 Then SHM_ReadParam(compdabase, vmt20, vmt21, vmt23, vmt24, Vmt60)

        If Idom = 6 Then NICA_ReadParam(Vmt60)

        If Ierr = 14 Then
            Call Erreur()
            Exit Sub
        End If

        ' From here on, ncomp and the db arrays are the lookup table that the component matching
        ' loop and the isotherm formula-weight loop search by id.
        Call StoreComponentDatabase(ncomp, dbcompid, Namedb, dbcharge, dbdha, dbdhb, dbgfw)


        Input(1, SC_Iads(1))
        Input(1, SC_Numads)
        Input(1, SC_Iabq(1))

        ' Finite adsorption parameters are read only when at least one adsorption entry exists and
        ' the first SC_Iabq value is positive.
        If SC_Numads > 0.5 And SC_Iabq(1) > 0 Then SC_ReadAdsorptionParam(vmt20, vmt21, Vmt60, ihi) '*******FINITE AD/DES OPTION

        compcount = 0

        ' This value is either the optional isotherm label or the next field in the file. Each
        ' optional block leaves the next label or value in workdummy for the test that follows.
        Input(1, workdummy)
        If TypeOf workdummy Is String Then
            If workdummy = "Isotherm reactions" Then
                Input(1, Isomodeltype)
                Input(1, Isodatabase)
                ' From the 2.3-format flag onward, the isotherm element names are listed in pairs
                ' with a number. The numbers are read into stx and overwritten, and the names are
                ' kept so that Iso_elid can be filled when matching components are read.
                If vmt23 = True Then
                    Input(1, Iso_LSrat) 'NEW: LS/L OF ISOTHERMS
                    Input(1, Iso_elcount)
                    For i = 1 To Iso_elcount
                        Input(1, isoname(i))
                        Input(1, stx)
                    Next i
                End If

                Input(1, workdummy)
                Dbnamecheck(Isodatabase, idd)
                If Isodatabase = "no" Then
                    Ierr = 14
                    Call Erreur()
                    Exit Sub
                End If


            End If
        End If


        ' The BLM block is optional. Its extra data source, FQ option and endpoint fields are
        ' present only in the newest format flag Vmt73. Otherwise BLM_FQoption, valsfrom and
        ' blmendpoint are not read here.
        If TypeOf workdummy Is String Then
            If workdummy = "BLM included in this problem" Then
                BLMoption = True
                Input(1, blmdabase)
                Input(1, strsurf)
                If Vmt73 = True Then
                    Input(1, valsfrom)
                    Input(1, BLM_FQoption)
                    Input(1, blmendpoint)
                End If

                Input(1, workdummy)
            End If
        End If

        ' ncomprecords is the number of component records that follow. The loop below reads records until
        ' the count of accepted components reaches it.
        Input(1, ncomprecords)
' This loop is written with GoTo: nexxx reads one record and either stores it or drops it. Once
' compcount reaches ncomprecords, one trailing field is consumed and control jumps to nexde.
nexxx:
        If compcount >= ncomprecords Then
            Input(1, workdummy)
            GoTo nexde
        End If
        Input(1, compid)
        Input(1, totconc)
        Input(1, logguess)
        Input(1, reguessflag)
        ' Without vmt25, dissolvedflag is never read, so every component ends up with Tdissolved "n".
        If vmt25 = True Then Input(1, dissolvedflag)
        Input(1, compname)


        ' In a total-concentration sweep that is not a titration or mixing, the total of the first
        ' swept component becomes the sweep's start value. It is taken before any solid-to-liquid
        ' scaling.
        If mIsweep = 1 Then
            If compid = mIdxtitr(1) Then
                If mSweep = "TOTAL CONC" And Not mMulgen = "Titration/mixing" Then mStartval = totconc
            End If
        End If

        ' With the solid option on, totals are divided by the ratio and the log guess is lowered
        ' by its log10. For example, a total of 1e-3 with a ratio of 10 becomes 1e-4, and a guess
        ' of -3 becomes -4. Totals at or below 1e-16 are left unchanged.
        If mIsolidoption = 1 And totconc > 0.0000000000000001 Then
            totconc = totconc / mLsratio
            logguess = logguess - Log10(mLsratio)
        End If
        remapped = False


        If SHM_Bulk = 2 Then
            ' A dropped record is not counted. ncomprecords is lowered by one so the loop still stops
            ' after reading every record.
            If compid = 1902 Or compid = 2002 And Not SHM_HFAtype(9) = "Other" Or compid = 1903 Or compid = 1905 Or compid = 2003 And Not SHM_HFAtype(9) = "Other" Or compid = 2005 And Not SHM_HFAtype(9) = "Other" Or compid = 1999 Or compid = 2099 And Not SHM_HFAtype(9) = "Other" Then ncomprecords = ncomprecords - 1 : GoTo nexxx
            ' Two ids are shifted down by 100. The database ids are then shifted the same way so
            ' that the matching loop still finds them under their new numbers.
            If compid = 1801 Then
                compid = 1701
                remapped = True
            ElseIf compid = 1901 Then
                compid = 1801
                remapped = True
            End If
            If remapped Then
                For i = 1 To ncomp
                    If (compid = 1701 And dbcompid(i) = 1801) Or (compid = 1801 And dbcompid(i) = 1901) Or (compid = 1901 And dbcompid(i) = 2001) Then
                        dbcompid(i) = dbcompid(i) - 100
                    End If
                Next
            End If
        End If

        compcount += 1
        ' Idx, Namemm and the other component arrays hold 120 entries.
        If compcount > 120 Then
            Ierr = 1
            Call Erreur()
            Exit Sub
        End If

        Idx(compcount) = compid
        Namemm(compcount) = compname

        ' A component whose name equals an isotherm element name gives that element its id. The
        ' comparison is exact, so the names must match character for character.
        If Iso_elcount > 0 Then
            For i = 1 To Iso_elcount
                If compname = isoname(i) Then Iso_elid(i) = compid
            Next
        End If

        If Idx(compcount) = 1607 Or Idx(compcount) = 1627 Or Idx(compcount) = 1647 Or Idx(compcount) = 1667 Or Idx(compcount) = 1687 Then
            DL_PermanentSurf = True
        End If

        If Idx(compcount) = 1608 Or Idx(compcount) = 1628 Or Idx(compcount) = 1648 Or Idx(compcount) = 1668 Or Idx(compcount) = 1688 Then
            DL_PermanentInt = True
        End If


        ' Ids 127 to 129 always get a total of 1e-16, whatever the record says.
        If Idx(compcount) >= 127 And Idx(compcount) <= 129 Then totconc = 0.0000000000000001

        ' Under Idom 5, a zero guess for these ids becomes log10(total) - 3. For example, a total
        ' of 1e-3 gives a guess of -6.
        If Idom = 5 Then
            If Idx(compcount) = 1702 Or Idx(compcount) = 1802 Or Idx(compcount) = 1902 Or Idx(compcount) = 2002 Or Idx(compcount) = 2102 Or Idx(compcount) = 2202 Then
                If logguess = 0 Then logguess = Log10(totconc) - 3
            End If
        End If

        If SHM_Bulk = 2 Then
            If Idx(compcount) = 1702 Or Idx(compcount) = 1802 Or Idx(compcount) = 1902 Or Idx(compcount) = 2002 Or Idx(compcount) = 2102 Or Idx(compcount) = 2202 Then
                ' isub is the hundreds part minus 11: 1702 gives 6 and 1802 gives 7. Only those
                ' two take their total from SHM_Sitconc, and 1802 is also renamed.
                isub = Int(Idx(compcount) / 100) - 11
                If isub = 7 Then
                    totconc = SHM_Sitconc(7)
                    logguess = Log10(SHM_Sitconc(7)) - 3
                    Namemm(compcount) = "/HFA(7)(aq)"
                ElseIf isub = 6 Then
                    totconc = SHM_Sitconc(6)
                    logguess = Log10(SHM_Sitconc(6)) - 3
                End If
            Else
                isub = 0
            End If
        End If


        ' Id 140 has its total halved only when Icoralk is positive and the file has the Vmt72
        ' flag.
        If Idx(compcount) = 140 And Icoralk > 0 And Vmt72 = True Then totconc = totconc * 0.5

        If Idx(compcount) = 1607 Or Idx(compcount) = 1627 Or Idx(compcount) = 1647 Or Idx(compcount) = 1667 Or Idx(compcount) = 1687 Or Idx(compcount) = 1707 Or Idx(compcount) = 1807 Or Idx(compcount) = 1907 Or Idx(compcount) = 2007 Or Idx(compcount) = 2107 Or Idx(compcount) = 2207 Then DL_Diffuse = True


        ' In suspension mode these site ids guess log10(total) - 2, for example -5 for a total of
        ' 1e-3. Ids 998 and 999 are only recorded here.
        If (Idx(compcount) = 1701 Or Idx(compcount) = 1801 Or Idx(compcount) = 1901 Or Idx(compcount) = 2001 Or Idx(compcount) = 2101 Or Idx(compcount) = 2201) And SHM_Mode = "Suspension" Then
            logguess = Log10(totconc) - 2
        ElseIf Idx(compcount) = 998 Then
            DL_Diffuse = True
            If Idom = 6 Then logguess = -5
            ' row998 and row999 keep the positions of ids 998 and 999. The diffuse-layer duplicates
            ' below copy their data.
            row998 = compcount
        ElseIf Idx(compcount) = 999 Then
            row999 = compcount

        End If

        ' For ids 1341 to 1364 the guess is log10(total). The sign of Log10 requires a positive
        ' total for a finite result.
        If Idx(compcount) >= 1341 And Idx(compcount) <= 1364 Then logguess = Log10(totconc)


        ' The same three id ranges get a guess of log10(total) - 2 in suspension mode and
        ' log10(total) otherwise. A second group of ranges keeps its guess unless it is 0, in
        ' which case the guess becomes -16.
        If ((Idx(compcount) >= 1611 And Idx(compcount) <= 1619) Or (Idx(compcount) >= 1631 And Idx(compcount) <= 1639) Or (Idx(compcount) >= 1651 And Idx(compcount) <= 1659)) And SHM_Mode = "Suspension" Then
            logguess = Log10(totconc) - 2

        ElseIf (Idx(compcount) >= 1611 And Idx(compcount) <= 1619) Or (Idx(compcount) >= 1631 And Idx(compcount) <= 1639) Or (Idx(compcount) >= 1651 And Idx(compcount) <= 1659) Then
            logguess = Log10(totconc)
        ElseIf (Idx(compcount) >= 1601 And Idx(compcount) <= 1603) Or (Idx(compcount) >= 1621 And Idx(compcount) <= 1623) Or (Idx(compcount) >= 1641 And Idx(compcount) <= 1643) Then
            If logguess = 0 Then
                logguess = -16
            End If
        End If

        ' Gx keeps the log guess and X its antilog. For example, a guess of -4 gives X = 1e-4.
        Gx(compcount) = logguess


        X(compcount) = 10 ^ (logguess)

        T(compcount) = totconc

        ' Only "n" or "N" turns reguessing off. Any other value, including an empty field, gives
        ' "y".
        If reguessflag = "N" Then reguessflag = "n"
        If reguessflag = "n" Then
            Reguess(compcount) = "n"
        Else
            Reguess(compcount) = "y"
        End If
        ' Under the older formats dissolvedflag was never read, so every component falls to "n"
        ' here.
        If dissolvedflag = "y" Or dissolvedflag = "Y" Then
            Tdissolved(compcount) = "y"
        ElseIf dissolvedflag = "t" Or dissolvedflag = "T" Then

            ' A "t" flag switches BLM toxicity mode on and replaces the total read above. With the
            ' Q* option the total is 5e-17. Otherwise it is strsurf times 1e-16, so strsurf 2
            ' gives 2e-16.
            blmtoxmode = "y"
            Tdissolved(compcount) = "t"
            If BLM_FQoption = "Q*" Then
                T(compcount) = 0.00000000000000005
            Else
                T(compcount) = strsurf * 0.0000000000000001 '*SPECIFIC SURFACE AREA *0.1 nm
            End If
        Else
            Tdissolved(compcount) = "n"
        End If

        ' When the guess is within D0min of zero, X is set to 1 rather than to 10 ^ guess.
        If Math.Abs(logguess) <= D0min Then
            X(compcount) = 1.0#

        Else

            X(compcount) = 10 ^ (logguess)
        End If

        GoTo nexxx

nexde:

        ' Once all records are read, ids 998 and 999 are duplicated into the diffuse-layer ids
        ' from the rows remembered in row998 and row999, and comprefix is filled. Those rows must
        ' still point to 998 and 999 at this moment.
        If DL_Diffuse = True Then Call DL_DifDuplicateComponents(compcount, row998, row999, vmt21, comprefix) '********hfo diffuse layer option

        lastcomp = compcount

        ' lastcomp marks the end of the records read from file 1 before SHM_SplitUpComponents may
        ' add more; compcount then covers the added entries.
        If Idom = 5 Then
            SHM_SplitUpComponents(lastcomp, compcount)
        End If



        ' With BLM and Idom 5 or 6, the total of id 1700 or 1340 is scaled by 12000 times
        ' SHM_HStoC. Its guess is then reset to match the new total, so X equals T and Gx equals
        ' log10(T).
        If BLMoption = True And (Idom = 5 Or Idom = 6) Then
            If Idom = 5 Then
                For i = 1 To compcount
                    If Idx(i) = 1700 Then
                        'multiply by 12000
                        T(i) = T(i) * 12000 * SHM_HStoC
                        X(i) = T(i)
                        Gx(i) = Math.Log10(X(i))
                    End If
                Next i
            Else
                For i = 1 To compcount
                    If Idx(i) = 1340 Then
                        'multiply by 12000
                        T(i) = T(i) * 12000 * SHM_HStoC
                        X(i) = T(i)
                        Gx(i) = Math.Log10(X(i))
                    End If
                Next i
            End If
        End If

        'SPLIT UP COMPONENTS WITH (POSSIBLY) ONLY H+ AND OH- WHERE ONE IS POSITIVELY CHARGED AND THE OTHER NEGATIVE
        If SC_FhHioption = True Then SC_SplitUp(lastcomp, compcount, Namemm)

        lastcomp = compcount
        hasid2 = False

        ' Component id 2 must always be present. When the file lacks it, one entry is appended
        ' with a zero total, a zero log guess and activity 1.
        For i = 1 To lastcomp
            If Idx(i) = 2 Then hasid2 = True
        Next i
        If hasid2 = False Then
            lastcomp = lastcomp + 1
            lden = "y"
            Idx(lastcomp) = 2
            Gx(lastcomp) = 0
            T(lastcomp) = 0
            X(lastcomp) = 1
        End If
        compcount = lastcomp


        ' Namemm and comprefix hold 120 entries, so no more components are accepted.
        If compcount > 120 Then
            Ierr = 1
            Call Erreur()
            Exit Sub
        End If

        ' Nnn fixes the component count used by every later stage. Nn holds one count per group:
        ' group 1 is the components and groups 2 to 6 are species filled below.
        Nnn = compcount
        For j = 1 To 6
            Nn(j) = 0
        Next j

        ' Matrix a is cleared so that rows left from an earlier problem cannot leave stale
        ' coefficients. Each matched component then gets 1 on its diagonal.
        Array.Clear(a, 0, a.Length)

        id1 = 1440000
        id2 = 1499999

        ' Each component must be matched exactly once. Every branch below adds one to nmatched and
        ' leaves the inner loop, so the count equals nj only when nothing is missing.
        nj = Nnn
        nmatched = 0

        '****FROM ALL COMPONENTS IN THE GIVEN DATABASE
        'FIND THE SPECIES INP TO RUN AND ASSIGN SOME OF THE VALUES
        'AND DETERMINE THE NECESSARY INFORMATION

        For i = 1 To nj

            ' Diffuse-layer ids 1000 to 1023 are not searched in the database. Even ids copy
            ' charge, Debye-Hückel values, log K and limits from the row of 998, and odd ids copy
            ' them from the row of 999, with comprefix put in front of the name.
            If DL_Diffuse = True And Idx(i) > 999 And Idx(i) < 1024 Then
                nmatched = nmatched + 1
                If Idx(i) = 1000 Or Idx(i) = 1002 Or Idx(i) = 1004 Or Idx(i) = 1006 Or Idx(i) = 1008 Or Idx(i) = 1010 Or Idx(i) = 1012 Or Idx(i) = 1014 Or Idx(i) = 1016 Or Idx(i) = 1018 Or Idx(i) = 1020 Or Idx(i) = 1022 Then
                    Namn(i) = comprefix(i) & Namn(row998)
                    If Idom = 6 Then
                        'SOLID SPECIES**************************************************************
                        subx = Mid(comprefix(i), 2, 1)
                        If SHM_HFAstate(subx) = "Solid" And Not Right(Namn(i), 3) = "(s)" Then
                            Namn(i) = Namn(i) & "(s)"
                        End If
                    End If
                    Spcz(i) = Spcz(row998)
                    Dha(i) = Dha(row998)
                    Dhb(i) = Dhb(row998)
                    Idy(i) = Idx(i)
                    a(i, i) = a(row998, row998)
                    Gk(i) = Gk(row998)
                    Dh(i) = Dh(row998)
                    Maxgk(i) = Maxgk(row998)
                Else
                    Namn(i) = comprefix(i) & Namn(row999)
                    Spcz(i) = Spcz(row999)
                    Dha(i) = Dha(row999)
                    Dhb(i) = Dhb(row999)
                    Idy(i) = Idx(i)
                    a(i, i) = a(row999, row999)
                    Gk(i) = Gk(row999)
                    Dh(i) = Dh(row999)
                    Maxgk(i) = Maxgk(row999)
                End If
            Else
                For j = 1 To ncomp
                    If dbcompid(j) = Idx(i) Then
                        nmatched = nmatched + 1
                        Namn(i) = Namedb(j)
                        ' For database ids 1601 to 1699 the name comes from the input record
                        ' instead of the database, so names given in the file are kept.
                        If dbcompid(j) >= 1601 And dbcompid(j) <= 1699 Then Namn(i) = Namemm(i)
                        Spcz(i) = dbcharge(j)
                        Dha(i) = dbdha(j)
                        Dhb(i) = dbdhb(j)
                        Idy(i) = Idx(i)
                        a(i, i) = 1
                        Exit For
                    ElseIf SC_FhHioption = True AndAlso ((dbcompid(j) = 1611 And (Idx(i) = 1615 Or Idx(i) = 1616)) Or (dbcompid(j) = 1612 And (Idx(i) = 1617 Or Idx(i) = 1618)) Or (dbcompid(j) = 1613 And (Idx(i) = 1619 Or Idx(i) = 1620)) Or (dbcompid(j) = 1631 And (Idx(i) = 1635 Or Idx(i) = 1636)) Or (dbcompid(j) = 1632 And (Idx(i) = 1637 Or Idx(i) = 1638)) Or (dbcompid(j) = 1633 And (Idx(i) = 1639 Or Idx(i) = 1640)) Or (dbcompid(j) = 1651 And (Idx(i) = 1655 Or Idx(i) = 1656)) Or (dbcompid(j) = 1652 And (Idx(i) = 1657 Or Idx(i) = 1658)) Or (dbcompid(j) = 1653 And (Idx(i) = 1659 Or Idx(i) = 1660))) Then
                        nmatched = nmatched + 1
                        Namn(i) = Namemm(i)
                        Spcz(i) = dbcharge(j)
                        Dha(i) = dbdha(j)
                        Dhb(i) = dbdhb(j)
                        Idy(i) = Idx(i)
                        a(i, i) = 1
                        Exit For
                    ElseIf dbcompid(j) = 1702 And (Idx(i) > 1710 And Idx(i) < 1778) Or dbcompid(j) = 1802 And (Idx(i) > 1810 And Idx(i) < 1878) Or dbcompid(j) = 1902 And (Idx(i) > 1910 And Idx(i) < 1978) Or dbcompid(j) = 2002 And (Idx(i) > 2010 And Idx(i) < 2078) Or dbcompid(j) = 2102 And (Idx(i) > 2110 And Idx(i) < 2178) Or dbcompid(j) = 2202 And (Idx(i) > 2210 And Idx(i) < 2278) Then
                        subx = Int(Idx(i) / 100) - 11
                        Namn(i) = Namedb(j)
                        nmatched = nmatched + 1
                        Spcz(i) = 0
                        Idy(i) = Idx(i)
                        a(i, i) = 1
                        Exit For
                    ElseIf dbcompid(j) = 1701 And (Idx(i) > 1780 And Idx(i) < 1798) Or dbcompid(j) = 1801 And (Idx(i) > 1880 And Idx(i) < 1898) Or dbcompid(j) = 1901 And (Idx(i) > 1980 And Idx(i) < 1998) Or dbcompid(j) = 2001 And (Idx(i) > 2080 And Idx(i) < 2098) Or dbcompid(j) = 2101 And (Idx(i) > 2180 And Idx(i) < 2198) Or dbcompid(j) = 2201 And (Idx(i) > 2280 And Idx(i) < 2298) Then
                        subx = Int(Idx(i) / 100) - 11
                        Namn(i) = Namedb(j)
                        nmatched = nmatched + 1
                        Spcz(i) = 0
                        Idy(i) = Idx(i)
                        a(i, i) = 1
                        Exit For
                    End If
                Next j
            End If
        Next i
        ' Any component not found leaves nmatched short, which stops the run with error 6 before
        ' any species are read.
        If nmatched <> nj Then
            Ierr = 6
            Call Erreur()
            Exit Sub
        End If

        'Change (2) into either (1) or (6) depending on whether

        'some surface reactions have been selected or not

        If DL_Diffuse = True Then
            For i = 1 To nj
                'Criteria: if there is no adsorption specified, use (6). If there is,
                'use (1).

                'NOTE: assumption is that there is no IHS and a coexisting

                'diffuse layer.

                If Idx(i) = 998 Or Idx(i) = 999 Then

                    If vmt21 = True Then

                        ' When counterion slot 1 is not chosen, the first later slot set to 1
                        ' shifts the id by twice its slot number minus two and prefixes the name.
                        ' For example, slot 3 turns 998 into 1002 and adds "(3)".
                        If DL_Counterionvalue(1) = 0 Then

                            If DL_Counterionvalue(2) = 1 Then
                                Idx(i) = Idx(i) + 2
                                ionslot = 2
                            ElseIf DL_Counterionvalue(3) = 1 Then
                                Idx(i) = Idx(i) + 4
                                ionslot = 3
                            ElseIf DL_Counterionvalue(4) = 1 Then
                                Idx(i) = Idx(i) + 6
                                ionslot = 4
                            ElseIf DL_Counterionvalue(5) = 1 Then
                                Idx(i) = Idx(i) + 8
                                ionslot = 5
                            ElseIf DL_Counterionvalue(6) = 1 Then
                                Idx(i) = Idx(i) + 10
                                ionslot = 6
                            End If
                            ' ionslot is only set inside the branches above, so this prefix
                            ' assumes that one of slots 2 to 6 equals 1.
                            Namn(i) = "(" & Trim(Str(ionslot)) & ")" & Namn(i)
                            Idy(i) = Idx(i)

                        Else

                            'if internally acidity constants are specified,

                            'use "(1)" even if there's no adsorption carried out.

                            If SC_Numads > 0 Then
                                Namn(i) = "(1)" & Namn(i)

                            Else


                                Namn(i) = "(6)" & Namn(i)

                                'SOLID SPECIES**************************************************************
                                If Idom = 6 And SHM_HFAstate(6) = "Solid" Then
                                    Namn(i) = Namn(i) & "(s)"
                                End If

                            End If

                        End If

                    Else

                        Namn(i) = "(1)" & Namn(i)

                    End If

                End If
            Next i
        End If

        ' j starts at the component count. Each species taken from the databases is stored at the
        ' next row after the components.
        Nn(1) = Nnn
        j = Nn(1)
        Nn(2) = 0


        'LOCATE FIRST POSITION OF COMPONENTS FOR ISOTHERM VARIABLES

        If Isodatabase <> "" And Iso_elcount > 0 Then

            ' Each isotherm element takes the dbgfw value of the database component with the same
            ' id.
            For k = 1 To Iso_elcount
                For kk = 1 To ncomp
                    If Iso_elid(k) = dbcompid(kk) Then
                        mIsogfw(k) = dbgfw(kk)
                    End If
                Next kk
            Next k

        End If
        '*******************************************************************************

        If Idom > 0.5 And Idom < 4.5 Then


            ' B is sized from the group counts known at this point, with 4000 spare rows and 10
            ' spare columns, before the Gaussian components are read into it.
            neo = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)


            ReDim B(neo + 4000, Nnn + 10)

            'READ IN GAUSSIAN COMPONENTS


            If Odabase = "no" Then
                Ierr = 14
                Call Erreur()
                Exit Sub
            Else

                Call GAU_Input(j)

            End If

        End If

        ' Species groups 2 to 6 are read in order from the start of file 2. Each group ends with a
        ' record whose spid is 0.
        Seek(2, 1)


        ' Groups 2 to 6 are read one after another from one pass through file 2, so the groups
        ' must appear in that order in the file.
        For i = 2 To 6


            ' nl keeps the row where this group started, so that Nn(i) can count only the rows
            ' added in this group.
            nl = j

1615:
            While True 'The loop only stops at the end of the species group

                ' Every field of a record, including the reactant pairs and the three trailing
                ' values, is read before any skip test, so a skipped record still leaves file 2 at
                ' the start of the next record.
                Input(2, spid)
                Input(2, spname)
                Input(2, dhval)
                Input(2, logk)
                Input(2, maxgkval)
                Input(2, DP)
                Input(2, charge)
                Input(2, dhaval)
                Input(2, dhbval)
                Input(2, alkfctval)
                Input(2, ipfet)

                charge2 = False
                'the number of components in the reaction, respectively ipfet

                For kc = 1 To ipfet

                    Input(2, coef(kc))
                    Input(2, jdx(kc))
                    If jdx(kc) = 998 Or jdx(kc) = 999 Then charge2 = True

                Next kc

                Input(2, pebl)
                Input(2, workdummy)
                Input(2, workdummy)

                ' GoTo 1615 goes back into the loop to read the next record of the same group.
                ' Under the 2.1 format flag, any reaction with 998 or 999 as a reactant is
                ' dropped.
                If vmt21 = True And charge2 = True Then GoTo 1615

                ' With SIT activity (Kkdav 3), aqueous species whose DP equals 1 are dropped.
                If i = 2 And Kkdav = 3 And DP = 1 Then GoTo 1615

                ' The terminator is tested only after the two skips above, so a zero-id record is
                ' recognized only if neither skip applies to it.
                If spid = 0 Then Exit While '********************

                ' Group 5 is read but discarded when Iprint is 0.
                If (Iprint = 0 And i = 5) Then GoTo 1615

                '-----START READING IN INFORMATION ABOUT THE COMPONENT OF INTEREST------

                For kc = 1 To ipfet

                    ' A species is kept only when iadxx gives a nonzero Iadx for every reactant.
                    ' Any reactant without a component position drops the whole reaction.
                    Call iadxx(jdx(kc))

                    If Iadx = 0 Then
                        GoTo 1615
                    End If

                Next kc

                j = j + 1
                ' Species rows are limited to 4000. Going over that stops the run with error 2.
                If j > 4000 Then
                    Ierr = 2
                    Call Erreur()
                    Exit Sub
                End If

                Idy(j) = spid
                Gk(j) = logk
                ' Only species of group 2 are marked with Aqflag -1. Gk_Orig keeps the log K as
                ' read, separate from Gk.
                If i = 2 Then Aqflag(j) = -1
                Gk_Orig(j) = logk
                Dha(j) = dhaval
                Dhb(j) = dhbval
                Spcz(j) = charge
                Dh(j) = dhval
                Namn(j) = spname
                Maxgk(j) = maxgkval
                Alkfct(j) = alkfctval

                For kc = 1 To ipfet
                    Call iadxx(jdx(kc))
                    ' Each reactant coefficient is stored in row j under that reactant's component
                    ' column, so a(j, c) is the stoichiometry of component c in species j.
                    a(j, Iadx) = coef(kc) ' coefficient values corresponding to the component
                Next kc

                ' From here on, row998 no longer points to component 998.
                row998 = j
            End While

            ' SHM gel species, BLM species and diffuse-layer species are added only after group 2
            ' is read. They advance j, so their rows are counted in Nn(2).
            If i = 2 And Idom = 5 Then Call SHM_Gelspecies(j, vmt21)

            If i = 2 And BLMoption = True Then Call BLM_Readspecies(j, blmdabase, blmendpoint, strsurf, blmtoxmode)

            If i = 2 And DL_Diffuse = True Then
                Call DL_DifReadSpecies(j)

                If Ierr = 14 Then
                    Call Erreur()
                    Exit Sub
                End If
            End If

            ' Nn(i) gains the number of rows this group added, so for example a group that moves j
            ' from 40 to 55 adds 15.
            Nn(i) = Nn(i) + j - nl
            'NOTE: Nn(i) = # COMPONENTS FOR SPECIES GROUP I

        Next i


        ' Fxdph is reset to "n" before intype runs with the two fixed id bounds set above.
        Fxdph = "n"
        Call intype(id1, id2)

    End Sub

End Module
