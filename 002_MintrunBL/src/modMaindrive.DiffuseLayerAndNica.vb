' Reads counterion, NICA-Donnan and diffuse-layer data into the shared modGlodek arrays, and
' rewrites component totals and log K values for surface and humic sweeps. NICA_ReadParam reads
' file number 1 and fills slots 6 to 11 with humic settings. These include the counterion database
' names and flags that DL_DifReadSpecies later opens to append species rows, while Dbnamecheck
' resolves each database path or returns "no". The sweep routines rebuild totals from mTorig,
' looked up by component id in mTorigIdx, and recompute Gk from Gk_Orig, so each step starts from
' the same base. SC_SplitUp appends corner and edge components to Idx, T, X and Gx, and
' Reinitiate_Therest clears much of the shared state.
Partial Module modMaindrive


#Region "Module-level variables"
#End Region

    ''' <summary>Reads the NOM-complexation constants for various species</summary>
    Public Sub DL_DifReadSpecies(ByRef i As Integer)
        ' i is the running species count shared with the caller: each accepted record advances it
        ' by one and fills row i of the modGlodek species arrays, so the caller must pass the
        ' number of species already stored.
        Dim k As Integer
        Dim Dh As Single
        Dim Nosets As Integer
        Dim Aik As Single
        Dim q As Double
        Dim u As Double
        Dim f As Double
        Dim p As Single
        Dim Comment As String
        Dim b(12) As Single
        Dim Lflag As Boolean
        Dim a(12) As Integer
        Dim kk As Integer
        Dim d As Integer
        Dim r As Integer
        Dim ll As Integer
        Dim Dha As Single
        Dim Dhb As Single
        Dim Spcz As Single

        ' All eleven counterion database names are checked before any file is opened; Dbnamecheck
        ' with 0 shows no message, and any name it turns into "no" stops the whole read with Ierr
        ' 14.
        For d = 1 To 11
            If mCounterdabase(d) <> Nothing Then
                Dbnamecheck(mCounterdabase(d), 0)
                If mCounterdabase(d) = "no" Then
                    modGlodek.Ierr = 14
                    Exit Sub
                End If
            End If
        Next

        For d = 1 To 11
            Lflag = False
            r = d
            If modGlodek.DL_Counterionvalue(d) = 1 Then         'the first 6 surface names are non-human sorption sites, elements from 7 to 11 correspond to different humics
                ' An empty database name turns the slot's counterion flag back to 0 instead of
                ' opening a file.
                If Len(mCounterdabase(d)) = 0 Then
                    modGlodek.DL_Counterionvalue(d) = 0
                Else
                    ' Each record gives an id k, a name, ten numeric fields and a count Nosets,
                    ' followed by Nosets pairs of a value and a component id.
                    FileOpen(22, mCounterdabase(d), OpenMode.Input)
                    Do
                        Input(22, k)
                        Input(22, Comment)
                        Input(22, Dh)   'was single
                        Input(22, q)    'was double
                        Input(22, u)    'was double
                        Input(22, f)    'was double
                        Input(22, Spcz) 'was single
                        Input(22, Dha)  'was single
                        Input(22, Dhb)  'was single
                        Input(22, Aik)  'was single
                        Input(22, p)    'was single
                        Input(22, Nosets)
                        ' A record with k=0 marks the end of the file, where the file is closed.
                        If k = 0 Then
                            FileClose(22)
                            Exit Do
                        Else
                            For ll = 1 To Nosets
                                Input(22, b(ll))
                                Input(22, a(ll))
                                ' Ids 998 and 999 are shifted by two per slot, so for d = 3, 998
                                ' becomes 1002 and 999 becomes 1003.
                                If a(ll) = 998 Or a(ll) = 999 Then
                                    a(ll) = a(ll) + (r - 1) * 2
                                End If
                                ' Only the first component may be 1607 or 1608, and it is moved
                                ' into the slot's own range. Slots 1 to 6 shift by 20 per slot (r
                                ' = 3 turns 1607 into 1647), and humic slots shift by 100 (r = 7
                                ' turns 1607 into 1807).
                                If ll = 1 And (a(ll) = 1607 Or a(ll) = 1608) Then
                                    If r < 7 Then
                                        a(ll) = a(ll) + (r - 1) * 20
                                    Else
                                        a(ll) = a(ll) + (r - 5) * 100
                                    End If
                                End If
                            Next
                            ' A record is dropped when any of its components is missing from the
                            ' current component list; the jump skips storing it, so i stays
                            ' unchanged and the next record is read.
                            For ll = 1 To Nosets
                                iadxx(Int(a(ll)))
                                If modGlodek.Iadx = 0 Then 'a(ll) not in C-H complex in first step
                                    GoTo 160
                                End If
                            Next
                            'read the Komp-values
                            i = i + 1
                            If i > 4000 Then
                                modGlodek.Ierr = 2
                                FileClose(22)
                                Erreur()
                                Exit Sub
                            End If
                            'create the Y-index (index number for compilation of matrix B)
                            If a(1) < 1607 Then
                                modGlodek.Idy(i) = k + 1000 * r
                            ElseIf a(1) >= 1607 Then
                                If r < 7 Then
                                    modGlodek.Idy(i) = k + (r - 1) * 200000
                                Else
                                    modGlodek.Idy(i) = k + (r - 5) * 1000000
                                End If
                            End If
                            ' Row i takes the record's constants, and its name gets the slot
                            ' number as a prefix, e.g. "(3)" before the comment text, which
                            ' DL_diffuseplaces later parses to find the slot.
                            modGlodek.Gk(i) = q
                            modGlodek.Dha(i) = Dha
                            modGlodek.Dhb(i) = Dhb
                            modGlodek.Spcz(i) = Spcz
                            modGlodek.Dh(i) = Dh
                            modGlodek.Namn(i) = "(" + Trim(Str(d)) + ")" + Comment
                            If modGlodek.Idom = 6 And modGlodek.SHM_HFAstate(r) = "Solid" Then ' changes on 28/9-06
                                modGlodek.Namn(i) = modGlodek.Namn(i) + "(s)"                  ' so humic molecular mass is considered for solid HA/FA also
                            End If
                            modGlodek.Maxgk(i) = u
                            modGlodek.Alkfct(i) = p
                            ' Each value goes into row i of matrix a, at the column where its
                            ' component id sits, found again through iadxx.
                            For kk = 1 To Nosets
                                iadxx(a(kk))
                                modGlodek.a(i, modGlodek.Iadx) = b(kk)
                            Next
                        End If
160:
                    Loop
                End If
            End If
        Next
    End Sub

    ''' <summary>Reads NICA-Donnan parameters</summary>
    Public Sub NICA_ReadParam(ByRef vmt60 As Boolean)
        ' File number 1 must already be open and positioned at the NICA-Donnan section; vmt60
        ' picks the layout, and humic data land in slots 6 to 11 of the shared arrays.
        Dim aa() As Double
        ReDim aa(2)
        Dim Modetext As String

        Dim j As Integer
        Dim b(11) As Single      'HA/FA compl. constant
        Dim c(11) As Single      'FA specific compl. constant
        Dim Skiptext As String
        Dim Jtp As String
        Dim s As Double
        Dim vmt70 As Short
        Dim NICA_Donnan_String2 As String
        Dim NICA_Donnan_String3 As String
        Dim NICA_Donnan_String4 As String
        Dim NICA_Donnan_String5 As String
        Dim jHs As Integer
        Dim heading As Object

        Input(1, heading)
        If vmt60 = True Then
            Input(1, Skiptext)
            Input(1, Modetext)
            ' Any mode text other than "Suspension" is stored as "Aqueous".
            If Modetext = "Suspension" Then
                modGlodek.SHM_Mode = Modetext
            Else
                modGlodek.SHM_Mode = "Aqueous"
            End If

            Input(1, Skiptext)
            ' SHM_Nohumo sets how many humic blocks follow; block j fills slot j + 5, so the first
            ' humic goes to slot 6.
            Input(1, modGlodek.SHM_Nohumo)
            For j = 1 To modGlodek.SHM_Nohumo
                jHs = j + 5
                Input(1, Skiptext) 'kort tekst
                Input(1, modGlodek.SHM_HFAtype(jHs))
                Input(1, modGlodek.SHM_HFAstate(jHs))   'Solid or Solute
                Input(1, modGlodek.SHM_Dbname(jHs))     'built in NICA-Donnan
                ' Only non-empty built-in database names are checked, with no message box; a
                ' missing file comes back as "no".
                If modGlodek.SHM_Dbname(jHs) <> Nothing Then
                    Dbnamecheck(modGlodek.SHM_Dbname(jHs), 0)
                End If
                Input(1, mAdabase(jHs))
                Input(1, modGlodek.DL_Counterionvalue(jHs))
                Input(1, mCounterdabase(jHs)) 'built into NICA-Donnan
                Input(1, modGlodek.SC_Solcon(jHs))

            Next
            Input(1, Skiptext) 'kort tekst
            Input(1, s)
            Input(1, s)
            'nedre tekst
            Input(1, modGlodek.SHM_HStoC)
            Input(1, s)
            Input(1, modGlodek.SHM_Bulk)

            ' The extra suspension parameters are read only when the global Vmt70 flag is set and
            ' the file's own vmt70 value is 1.
            If modGlodek.Vmt70 = True Then
                'vmt70
                Input(1, vmt70)
                If vmt70 = 1 Then
                    Input(1, Skiptext)
                    Input(1, modGlodek.SHM_Beta)
                    Input(1, modGlodek.SHM_GammaV)
                    Input(1, modGlodek.SHM_Csolid)
                End If
            End If 'vmt70
        Else    'vmt60 = .false.
            ' The heading text selects the older layout. The two FD headings differ only by a
            ' trailing space, and the one with the space marks a suspension run and carries two
            ' more strings.
            If heading = "NICA-Donnan parameters read from: " Then
                Jtp = "y"
                Input(1, NICA_Donnan_String2)
                Input(1, NICA_Donnan_String3)
            ElseIf heading = "NICA-Donnan version FD" Then
                Jtp = "y2"
                Input(1, heading)
                Input(1, NICA_Donnan_String2)
                Input(1, NICA_Donnan_String3)
            ElseIf heading = "NICA-Donnan version FD " Then
                Jtp = "y3"
                modGlodek.NICA_Susp = True
                Input(1, heading)
                Input(1, NICA_Donnan_String2)
                Input(1, NICA_Donnan_String3)
                Input(1, NICA_Donnan_String4)
                Input(1, NICA_Donnan_String5)
            Else
                Jtp = "n"
                Input(1, NICA_Donnan_String2)
                ' For the remaining layout, combination names ending in "D" get the "(6)" slot
                ' prefix when they lack it, so "CaD" becomes "(6)CaD"; names already prefixed are
                ' left alone.
                If modGlodek.Countess > 1 Then
                    For j = 1 To modGlodek.Countess
                        If Left(modGlodek.Coname(j), 3) <> "(6)" Then
                            If Right(modGlodek.Coname(j), 1) = "D" Then
                                modGlodek.Coname(j) = "(6)" + modGlodek.Coname(j)
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Slots are filled in order, so the first empty database name ends the loop. Each slot
        ' gets the fixed values 99 and 52 and zero reference charges before its parameters are
        ' read.
        For j = 6 To 11
            If modGlodek.SHM_Dbname(j) = Nothing Then Exit For  ' exit for loop if surface name is empty
            modGlodek.SC_Iads(j) = 99
            modGlodek.SC_Iabq(j) = 52
            modGlodek.SC_Ref1charge(j) = 0
            modGlodek.SC_Ref2charge(j) = 0
            ' The database alternates heading lines and values. The optional "Fixed VD" heading is
            ' followed by the fvd value and one more heading, so p1 is read after a heading line
            ' in both cases.
            FileOpen(15, modGlodek.SHM_Dbname(j), OpenMode.Input)
            Input(15, heading)
            Input(15, heading)
            Input(15, b(j))   'read HA/FA compl. constant from NICA-Donan-database
            Input(15, heading)
            Input(15, c(j))   'read FA-specific compl. constant from NICA-Donan-database
            Input(15, heading)

            Input(15, modGlodek.NICA_b(j))
            Input(15, heading)
            If heading = "Fixed VD (for solid HA/FA only)" Then
                Input(15, modGlodek.NICA_fvd(j))
                Input(15, heading)
            End If
            Input(15, modGlodek.NICA_p1(j))
            Input(15, heading)
            Input(15, modGlodek.NICA_p2(j))
            Input(15, heading)
            Input(15, modGlodek.NICA_mref1(j))
            Input(15, heading)
            Input(15, modGlodek.NICA_mref2(j))
            FileClose(15)
        Next

    End Sub

    ''' <summary>reads diffuse layer complexation parameters from the MTR file</summary>
    Public Sub DL_diffuseplaces(ByRef k2 As Integer)
        ' Only species rows 1 to Nn(1)+Nn(2) are scanned. ReDim without Preserve empties both maps
        ' on every call, so only links made for the current k2 remain.
        Dim ksp As Integer
        Dim k As Integer
        Dim j As Integer
        Dim Snom As String
        Dim jstemp As Integer

        'code below identifies the "other" species of Eh and "Other" species of first type (b=1)
        jstemp = modGlodek.Nn(1) + modGlodek.Nn(2)
        ReDim modGlodek.DL_Diffuseplace(jstemp)
        ReDim modGlodek.DL_Diffuseplace2(jstemp)
        For ksp = 1 To jstemp
            ' A name like "(3)CaD" yields slot digit "3" and, after removing the three-character
            ' prefix and the trailing D, the base name "Ca". Every other species named exactly
            ' "Ca" then points at the D species through DL_Diffuseplace.
            If Right(modGlodek.Namn(ksp), 1) = "D" Then
                j = Mid(modGlodek.Namn(ksp), 2, 1)
                If k2 = j Then
                    Snom = Right(modGlodek.Namn(ksp), Len(modGlodek.Namn(ksp)) - 3)
                    Snom = Left(Snom, Len(Snom) - 1)
                    For k = 1 To jstemp
                        If (k <> ksp) And (Snom = modGlodek.Namn(k)) Then
                            modGlodek.DL_Diffuseplace(k) = ksp
                        End If
                    Next
                End If
            ElseIf Right(modGlodek.Namn(ksp), 4) = "D(s)" Then
                j = Mid(modGlodek.Namn(ksp), 2, 1)
                If k2 = j Then
                    Snom = Right(modGlodek.Namn(ksp), Len(modGlodek.Namn(ksp)) - 3)
                    Snom = Left(Snom, Len(Snom) - 4)
                    For k = 1 To jstemp
                        If (k <> ksp) And (Snom = modGlodek.Namn(k)) Then
                            modGlodek.DL_Diffuseplace2(k) = ksp
                        End If
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' reads and establishes DI-values using MTR-files
    ''' </summary>
    Public Sub DI_Readvalues()
        Dim i As Integer

        ' mDvalue is rebuilt for mDI_Nopoints points, starting at index 1; an Eh or pe axis refers
        ' to component 1.
        ReDim mDvalue(mDI_Nopoints)
        If modGlodek.DI_Yaxis = "Eh" Or modGlodek.DI_Yaxis = "pe" Then
            mDI_Compid = 1
            If modGlodek.DI_Yaxis = "Eh" Then
                ' Eh start and step are multiplied by -5040.24/(1000*Tempk). At Tempk 298.15 an Eh
                ' start of 100 becomes about -1.69, and the points built below use this scale.
                mDI_Start = -(mDI_Start) * 5040.24 / (1000.0F * modGlodek.Tempk)
                mDI_Inc = -(mDI_Inc) * 5040.24 / (1000.0F * modGlodek.Tempk)
            End If
        End If
        For i = 1 To mDI_Nopoints
            ' Point i is the start plus (i - 1) steps, so point 1 equals the start value.
            mDvalue(i) = mDI_Start + (i - 1) * mDI_Inc      '  log value
        Next

    End Sub

    ''' <summary>
    ''' checks whether a database exists, otherwise looks for it in the run directory
    ''' </summary>
    ''' <param name="dabase">the name of database to check; if the file is not found, dabase is returned with the run directory path; dabase is returned as "no" if no file could be found</param>
    ''' <param name="probnumber">controls whether a message box is to appear or not; if value is 1 then a message box warns that the chosen database could not be found</param>
    Public Sub Dbnamecheck(ByRef dabase As String, ByRef probnumber As Integer)
        Dim New_Dabase As String, Tmpcmd As String
        Dim LocnSlash_In_Dab As Integer, Msgtext As String

        ' Dir returns an empty string for a missing file, which compares equal to Nothing here; an
        ' IOException from the lookup is treated the same way.
        Try
            Tmpcmd = Dir(dabase)              ' CHECK WHETHER FILE EXISTS
        Catch ioe As IO.IOException
            Tmpcmd = Nothing
        End Try

        If Tmpcmd = Nothing Then        ' FILE NOT FOUND, SEARCH RUNDIR
            ' Only a name containing a backslash is retried. The part from the last backslash on,
            ' e.g. "\thermo.vdb" from "C:\data\thermo.vdb", is appended to Rundirectory2, and
            ' since dabase is ByRef the caller sees the rewritten path.
            LocnSlash_In_Dab = InStrRev(dabase, "\")   'location of the last "\" in file name
            If LocnSlash_In_Dab > 0 Then
                New_Dabase = dabase
                Tmpcmd = Mid(dabase, LocnSlash_In_Dab)
                dabase = modGlodek.Rundirectory2 + Tmpcmd
                Tmpcmd = Dir(dabase)
                ' The warning appears whenever probnumber is 1 and the first lookup failed,
                ' whether or not the run-directory copy exists.
                If probnumber = 1 Then
                    Msgtext = "The chosen database " + New_Dabase + " could not be found. Using the default database instead"
                    MsgBox(Msgtext, vbExclamation + vbOKOnly, "Visual MINTEQ")
                End If
            End If
            ' If neither lookup finds a file, or the name had no backslash, the caller gets "no"
            ' back.
            If Tmpcmd = Nothing Then
                dabase = "no"
            End If
        End If
    End Sub

    ''' <summary>Calculates and modifies the log K value for each surface complex depending of the surface charging</summary>
    Public Sub SC_chargecorrection(ByRef site As Integer, ByRef surfno As Integer)
        Dim n As Integer

        ' Only surfaces 1 to 5 are changed. The species id is 1610 + site + 20*(surfno - 1), so
        ' site 2 on surface 3 gives 1652, and the row left in Iady by iadyy has its charge
        ' replaced.
        If surfno < 6 Then
            n = 1610 + site + (surfno * 20 - 20)
            iadyy(n)
            modGlodek.Spcz(modGlodek.Iady) = modGlodek.SC_Refcharge(site, surfno)
        End If

    End Sub

#Region "Surface Complexation iteration variations of maindrive"

    ''' <summary>
    ''' a variation of the master program which iterates with the SHM_HFAcharge variable that changes the functional protonation constants in the MTR file.
    ''' </summary>
    Public Sub SHM_IrSweep_DOC(ByRef fapos As Integer)
        Dim logTxx As Double
        Dim logTyy As Double
        Dim logTzz As Double
        Dim logTxxy As Double
        Dim Tzz As Double
        Dim i As Integer
        Dim sumupAl As Integer
        Dim Ixi As Integer
        Dim Ixii As Integer
        Dim j As Integer
        Dim L_int As Integer
        Dim M_int As Integer
        Dim Icomp As Integer
        Dim Ipos As Integer
        Dim Logkshift As Double
        Dim Idomone As Integer
        Dim Idomtwo As Integer
        Dim Idomsum As Integer

        ' The component id range depends on the humic model. For Idom 5 and fapos 7 it is 1811 to
        ' 1879, with sum component 1801. For Idom 6, fapos 3 gives 1338 and 1339, fapos 8 gives
        ' 1351 and 1352, and fapos 10 gives 1361 and 1362.
        If modGlodek.Idom = 5 Then   'fulvic acid
            Idomone = fapos * 100 + 1111
            Idomtwo = fapos * 100 + 1179
            Idomsum = fapos * 100 + 1101
        ElseIf modGlodek.Idom = 6 Then   'NICA-DONNAN humic acid
            If fapos < 8 Then
                Idomone = 1335 + fapos
                Idomtwo = 1336 + fapos
            ElseIf fapos < 10 Then   'skip to, say, 1343
                Idomone = 1343 + fapos
                Idomtwo = 1344 + fapos
            Else
                Idomone = 1351 + fapos
                Idomtwo = 1352 + fapos
            End If
        End If

        'get the values before modifying site charge
        For j = Idomone To Idomtwo
            iadxx(j)
            If modGlodek.Iadx <= 0 Then
                'continue
            Else
                ' Totals are rebuilt from mTorig each time, so repeated sweep steps do not
                ' compound the factor; each component finds its saved total by its id, as rows
                ' move after the first problem. Components absent from the run are skipped.
                modGlodek.T(modGlodek.Iadx) = mTorig(Array.IndexOf(mTorigIdx, j)) * mF1811
            End If
        Next
        ' Only the fulvic model goes on to shift log K values; for Idom 6 the sweep changes totals
        ' only.
        If modGlodek.Idom = 5 Then   'fulvic acid
            iadxx(Idomsum)
            If modGlodek.Iadx <= 0 Then
                'continue
            Else
                modGlodek.T(modGlodek.Iadx) = mTorig(Array.IndexOf(mTorigIdx, Idomsum)) * mF1811
            End If
            ' A species belongs to this range when Idy \ 10000 falls between the two ids; for
            ' example, Idy 18150000 maps to component 1815.
            L_int = Idomone * 10000
            M_int = Idomtwo * 10000 + 9999
            For i = 1 To modGlodek.Nn(1) + modGlodek.Nn(2)
                If (modGlodek.Idy(i) < L_int) Or (modGlodek.Idy(i) >= M_int) Then
                    'continue
                Else
                    ' sumupAl counts the species' own component plus the B entries within the id
                    ' range, skipping the own column; the second and third such entries give Ixi
                    ' and Ixii.
                    Icomp = modGlodek.Idy(i) \ 10000
                    iadxx(Icomp)
                    Ipos = modGlodek.Iadx
                    If Ipos <> 0 Then
                        sumupAl = 1
                    End If
                    For j = 1 To modGlodek.Nnn
                        If (j = Ipos) Or (modGlodek.B(i, j) < Idomone) Or (modGlodek.B(i, j) > Idomtwo) Then
                            'continue
                        Else
                            sumupAl = sumupAl + 1
                            If sumupAl = 2 Then
                                Ixi = j
                            End If
                            If sumupAl = 3 Then
                                Ixii = j
                            End If
                        End If
                    Next
                    ' The shift combines the log10 totals of the two or three components found. It
                    ' is subtracted from Gk_Orig, so repeated sweep steps do not add up, and mGk2
                    ' gets the same value from the second problem on.
                    If sumupAl = 2 Then
                        logTxx = Log10(modGlodek.T(modGlodek.B(i, Ipos)))
                        logTyy = Log10(modGlodek.T(modGlodek.B(i, Ixi)))
                        Tzz = modGlodek.T(modGlodek.B(i, Ipos)) + modGlodek.T(modGlodek.B(i, Ixi))
                        logTzz = Log10(Tzz)
                        Logkshift = logTxx * logTyy - logTzz
                        'modify gki with Logkshift
                        modGlodek.Gk(i) = modGlodek.Gk_Orig(i) - Logkshift
                        If modGlodek.Iprob > 1 Then
                            mGk2(i) = modGlodek.Gk_Orig(i) - Logkshift
                        End If
                    ElseIf sumupAl = 3 Then
                        logTxx = Log10(modGlodek.T(modGlodek.B(i, Ipos)))
                        logTyy = Log10(modGlodek.T(modGlodek.B(i, Ixi)))
                        logTzz = Log10(modGlodek.T(modGlodek.B(i, Ixii)))
                        Tzz = modGlodek.T(modGlodek.B(i, Ipos)) + modGlodek.T(modGlodek.B(i, Ixi)) + modGlodek.T(modGlodek.B(i, Ixii))
                        logTxxy = Log10(Tzz)
                        Logkshift = logTxx * logTyy * logTzz - logTxxy
                        modGlodek.Gk(i) = modGlodek.Gk_Orig(i) - Logkshift
                        If modGlodek.Iprob > 1 Then
                            mGk2(i) = modGlodek.Gk_Orig(i) - Logkshift
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    'Used by the variation of Surface complexation
    Public Sub SC_IrSweep(ByRef fapos As Integer)
        Dim IDOMBEG As Integer
        Dim IDOMEND As Integer
        Dim j As Integer
        Dim i1 As Integer
        Dim i As Integer
        Dim Bentry As Double
        Dim IXX As Integer

        ' Surface fapos covers ids 1591 + 20*fapos to 1596 + 20*fapos, e.g. 1611 to 1616 for fapos
        ' 1. Their totals are rebuilt from the saved originals times mF1811.
        IDOMBEG = 1591 + fapos * 20
        IDOMEND = 1596 + fapos * 20

        For j = IDOMBEG To IDOMEND
            iadxx(j)
            If modGlodek.Iadx <= 0 Then
                'continue
            Else
                modGlodek.T(modGlodek.Iadx) = mTorig(Array.IndexOf(mTorigIdx, j)) * mF1811
            End If
        Next
        IDOMBEG = IDOMBEG * 10000
        IDOMEND = IDOMEND * 10000 + 9999
        ' Species are picked by Idy \ 10000 within that range. Only those whose B entry at their
        ' own component's column is 2 get Gk = Gk_Orig - log10(T), so a total of 1E-4 puts Gk 4
        ' units above Gk_Orig.
        For i = 1 To modGlodek.Nn(1) + modGlodek.Nn(2)
            If (modGlodek.Idy(i) < IDOMBEG) Or (modGlodek.Idy(i) >= IDOMEND) Then
                'continue
            Else
                i1 = modGlodek.Idy(i) \ 10000
                iadxx(i1)
                IXX = modGlodek.Iadx
                Bentry = modGlodek.B(i, IXX)
                If Bentry <> 2 Then
                    'continue
                Else
                    modGlodek.Gk(i) = modGlodek.Gk_Orig(i) - Log10(modGlodek.T(IXX))
                    If modGlodek.Iprob > 1 Then
                        mGk2(i) = modGlodek.Gk_Orig(i) - Log10(modGlodek.T(IXX))
                    End If
                End If
            End If
        Next
    End Sub

#End Region
    ''' <summary>
    ''' Resets the remaining global variables
    ''' </summary>
    Public Sub Reinitiate_Therest()

        ' Erase sets an array to Nothing, so B, Gk_Orig2 and the DL place maps must be dimensioned
        ' again before use. Array.Clear zeroes elements but keeps the size, and needs those arrays
        ' to exist already.
        modGlodek.Isooption = Nothing
        modGlodek.Isomodeltype = Nothing
        modGlodek.Isodatabase = Nothing
        modGlodek.Lastime = Nothing
        modGlodek.BLM_FQoption = Nothing
        modGlodek.Iprob = 0
        modGlodek.Fions = 0
        modGlodek.Countess = 0
        modGlodek.Icoralk = 0
        modGlodek.Idom = 0
        modGlodek.Kkdav = 0
        Erase modGlodek.B
        Array.Clear(modGlodek.Gk_Orig, 0, modGlodek.Gk_Orig.Length)
        Erase modGlodek.Gk_Orig2
        modGlodek.SC_AdsorptionFiniteOption = False
        Array.Clear(modGlodek.Tttorig, 0, modGlodek.Tttorig.Length)
        Array.Clear(modGlodek.Tdissolved, 0, modGlodek.Tdissolved.Length)
        Array.Clear(modGlodek.Aqflag2, 0, modGlodek.Aqflag2.Length)
        Array.Clear(modGlodek.DL_IntWaterRatio, 0, modGlodek.DL_IntWaterRatio.Length)

        Array.Clear(modGlodek.NICA_b, 0, modGlodek.NICA_b.Length)
        Array.Clear(modGlodek.NICA_fvd, 0, modGlodek.NICA_fvd.Length)
        Array.Clear(modGlodek.NICA_p1, 0, modGlodek.NICA_p1.Length)
        Array.Clear(modGlodek.NICA_p2, 0, modGlodek.NICA_p2.Length)
        Array.Clear(modGlodek.NICA_mref1, 0, modGlodek.NICA_mref1.Length)
        Array.Clear(modGlodek.NICA_mref2, 0, modGlodek.NICA_mref2.Length)

        modGlodek.Iptadiss = Nothing
        modGlodek.Jptadiss = Nothing
        modGlodek.Imaxdiss = Nothing
        modGlodek.Jmaxdiss = Nothing
        modGlodek.Sweepvalue = Nothing
        Erase modGlodek.DL_Origplace
        Erase modGlodek.DL_Diffuseplace
        Erase modGlodek.DL_Diffuseplace2

    End Sub

    ''' <summary>
    ''' Adds and modifies the needed species to the already modified Idx after NOM corrections; Adds corner and edge sites
    ''' </summary>
    ''' <param name="ii">Number of elements in Idx</param>
    ''' <param name="j">Sum of elements to be used in other programs</param>
    ''' <param name="cmpnam">Name of all the elements in Idx</param>
    Public Sub SC_SplitUp(ByRef ii As Integer, ByRef j As Integer, ByRef cmpnam() As String)
        ' Walks the five surfaces whose base ids start at 1611 and step by 20 up to 1691;
        ' Isorbdat2 numbers them 1 to 5 for the mNoExpComp, mExpComp, mCornProc and mEdgeProc
        ' tables.
        Dim ik As Integer
        Dim kk As Integer
        Dim Isorbdat2 As Integer
        Dim i As Integer
        Dim M As Integer
        Dim N As Integer
        Dim Ifound As Integer

        Isorbdat2 = 0
        M = 1611
        Do
            N = M
            Isorbdat2 = Isorbdat2 + 1
            kk = 0
            If mNoExpComp(Isorbdat2) = 0 Then GoTo 600
425:
            ' Label 425 restarts the search for component N in the first ii entries of Idx; a
            ' component that is not present ends work on this surface.
            ik = 0
            For i = 1 To ii
                If modGlodek.Idx(i) = N Then
                    ik = i
                    Exit For
                End If
            Next

            If ik = 0 Then
                GoTo 600
            End If
            ' If N is not among the surface's listed components, the next id, N + 1, is tried.
            Ifound = 0
            For i = 1 To mNoExpComp(Isorbdat2)
                If mExpComp(i, Isorbdat2) = N Then
                    Ifound = N
                End If
            Next
            If Ifound = 0 Then
                N = N + 1
                GoTo 425
            Else
                kk = kk + 1
                ' Two new components are appended when the corner and edge percentages together
                ' stay below 99.5; otherwise only the corner component is added.
                If mCornProc(Isorbdat2) + mEdgeProc(Isorbdat2) < 99.5 Then
                    modGlodek.SC_Numtoadd(Isorbdat2) = 2
                Else
                    modGlodek.SC_Numtoadd(Isorbdat2) = 1
                End If
                For i = 1 To modGlodek.SC_Numtoadd(Isorbdat2)
                    ii = ii + 1
                    ' New ids follow the base. With M = 1611, component 1611 gets 1615 and 1616,
                    ' 1612 gets 1617 and 1618, and 1613 gets 1619 and 1620.
                    If M = N Then
                        modGlodek.Idx(ii) = M + 4 + (i - 1)
                    ElseIf N - M = 1 Then
                        modGlodek.Idx(ii) = M + 6 + (i - 1)
                    ElseIf N - M = 2 Then
                        modGlodek.Idx(ii) = M + 8 + (i - 1)
                    End If
                    ' Totals and X values are split by percentage. With 30 % corner and 50 % edge,
                    ' a total of 1.0 gives 0.3 to the corner entry and 0.2 to the second entry,
                    ' and leaves 0.5 on the original.
                    If i = 1 Then
                        modGlodek.T(ii) = mCornProc(Isorbdat2) * 0.01 * modGlodek.T(ik)
                        modGlodek.X(ii) = mCornProc(Isorbdat2) * 0.01 * modGlodek.X(ik)
                    Else
                        modGlodek.T(ii) = (1.0 - 0.01 * (mCornProc(Isorbdat2) + mEdgeProc(Isorbdat2))) * modGlodek.T(ik)
                        modGlodek.X(ii) = (1.0 - 0.01 * (mCornProc(Isorbdat2) + mEdgeProc(Isorbdat2))) * modGlodek.X(ik)
                    End If
                    modGlodek.Gx(ii) = Log10(modGlodek.X(ii))
                    cmpnam(ii) = cmpnam(ik)
                Next
                modGlodek.T(ik) = 0.01 * mEdgeProc(Isorbdat2) * modGlodek.T(ik)
                modGlodek.X(ik) = 0.01 * mEdgeProc(Isorbdat2) * modGlodek.X(ik)
                modGlodek.Gx(ik) = Log10(modGlodek.X(ik))
                ' j reports the new component count to the caller. Once kk matches the surface's
                ' listed count, the next surface is taken; otherwise N + 1 is searched.
                j = ii
                If kk >= mNoExpComp(Isorbdat2) Then
                    GoTo 600
                Else
                    N = N + 1
                    GoTo 425
                End If
            End If
600:
            M = M + 20
        Loop While M <= 1691

    End Sub


End Module
