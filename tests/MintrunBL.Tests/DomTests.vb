' Dissolved organic matter models through MintStart.Main on the shipped DOM files (002_MintrunBL/data).
' Expected figures come from an offline python3/scipy solver of each model written from its
' definition (ENGINE.md 3.10-3.14), not from the engine: same constants, Davies b 0.3 with the
' engine's A, neutral log g = 0.1 I, water activity log10(1 - 0.017 * sum of totals).
Public Class DomTests

    ' Fresh water at pH 7 (Davies): Na 1 mM, Ca 0.5 mM, Cu 1 uM, Cl 2 mM.
    Private Const Water As String =
        "330,0,-7,""y"",""H+1""" & vbLf & "500,1.0E-03,-3,""y"",""Na+1""" & vbLf & "150,5.0E-04,-3.3,""y"",""Ca+2""" & vbLf &
        "231,1.0E-06,-7,""y"",""Cu+2""" & vbLf & "180,2.0E-03,-2.7,""y"",""Cl-1"""
    Private Const FixedPh As String = "3,1" & vbLf & "330,7,0,""H+1"""

    ''' <summary>The plain layout with a DOM database name (field 7) and a DOM block after the output list.</summary>
    Private Shared Function DomMinin(idom As Integer, domDb As String, domBlock As String, outputs As String,
                                     components As String) As String
        Dim m = EngineRun.PlainMinin($"0,{idom},1,1,0,0,0,0,1,0,0,0,0", 25, """pH""" & vbLf & outputs, Water & vbLf & components, FixedPh)
        m = m.Replace("""comp.vdb""" & vbLf & """no""", """comp.vdb""" & vbLf & """" & domDb & """")
        Dim k = m.IndexOf(vbLf & "0,0,0" & vbLf)
        Return m.Substring(0, k + 1) & domBlock & m.Substring(k)
    End Function

    ' Job 1: Gaussian DOM (gaussdom.vdb: humic group 144, fulvic group 145, H+/Ca+2/Cu+2, log-normal
    ' spread of the site constants). DOC 10 mg/L, 50 % C, mol. wt 1000. Idom 1: fixed charge, no
    ' DOM in the ionic strength; Idom 2 with POC 0: variable charge (site charge from the bound
    ' charge, DOM counted in I per molecule); Idom 3 with 20 mg/L POC on site 144: humic sites
    ' from the POC. DOM1 = free (ionised, unbound) humic sites. Tolerance: relative 5e-4 (the
    ' engine stops at a 1e-4 mass-balance residual).
    <Theory>
    <InlineData(1, "10,0,0,50,1000", 0.000000037913934303404234, 0.0000009515470026439413, 0.000016202087105500196, 0.000039571742791507025)>
    <InlineData(2, "10,0,0,50,1000", 0.000000052800991916896216, 0.0000009326065946449866, 0.000011274377543202192, 0.00004212347316210282)>
    <InlineData(3, "10,20,144,50,1000", 0.00000002112750623809724, 0.000000972997468620263, 0.000025880113347244283, 0.00007951094828712553)>
    Public Sub GaussianDom(idom As Integer, block As String, cu As Double, cuDom As Double, caDom As Double, freeSites As Double)
        Dim o = EngineRun.Run(DomMinin(idom, "gaussdom.vdb", block,
            """Cu+2"",""Concentration""" & vbLf & """Cu+2"",""Bound to DOM""" & vbLf & """Ca+2"",""Bound to DOM""" & vbLf &
            """DOM1"",""Concentration""",
            "144,0,-5,""y"",""DOM1""" & vbLf & "145,0,-5,""y"",""DOM2"""))
        Assert.Equal("no", o.Message(0))
        Near(cu, o.Value(0, "Cu+2", "Concentration"), 0.0005)
        Near(cuDom, o.Value(0, "Cu+2", "Bound to DOM"), 0.0005)
        Near(caDom, o.Value(0, "Ca+2", "Bound to DOM"), 0.0005)
        Near(freeSites, o.Value(0, "DOM1", "Concentration"), 0.0005)
    End Sub

    ''' <summary>The header literal that sets Vmt60 (the 2.6 layout), which the SHM and NICA blocks need.</summary>
    Private Shared Function Vmt60Header() As String
        Return HeaderLiteral("2.6")
    End Function

    ''' <summary>A Vmt60 problem: DOM block after the output list, component records with the te field.</summary>
    Private Shared Function Vmt60Minin(idom As Integer, outputs As String, domBlock As String, components As String,
                                       typeLines As String, Optional fixedI As Double = 0, Optional te As String = "y") As String
        Dim comps = (Water & vbLf & components).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(c) c.Replace(",""y"",", ",""y"",""" & te & ""","))
        Dim outs = ("""pH""" & vbLf & outputs).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(vbLf, {"""" & Vmt60Header() & """", """-""", "0", """-""", """thermo.vdb""", """type6.vdb""",
            """comp.vdb""", """no""", "25", """Celsius""", fixedI.ToString(Globalization.CultureInfo.InvariantCulture), """-""",
            $"0,{idom},1,1,0,0,{If(fixedI > 0, 1, 0)},0,1,0,0,0,0",
            """MULTI / SWEEP""", """Only multi""", "1", """Output list""", outs.Length.ToString()}) & vbLf &
            String.Join(vbLf, outs) & vbLf & domBlock & vbLf & "0,0,0" & vbLf & """Components""" & vbLf &
            comps.Count() & vbLf & String.Join(vbLf, comps) & vbLf & """end of components""" & vbLf & FixedPh & vbLf &
            typeLines & vbLf & """""" & vbLf & """end""" & vbLf
    End Function

    ' Jobs 3 and 4: NICA-Donnan (Idom 6), generic humic acid (nicaha_par.txt, nicaha_sp.txt) in slot 6,
    ' 20 mg/L, site totals 3.15 and 2.55 mol/kg (components 1341/1342), with its Donnan counter-ion
    ' DB (donnan.txt: "D" species of H+, Na+, Ca+2, Cu+2, Cl-); the Donnan component's own row is
    ' excluded (type 6, 1008) so that the Donnan phase balances the humic charge. Bound to DOM = NICA
    ' bound + Donnan phase. Tolerance: relative 5e-4.
    <Fact>
    Public Sub NicaDonnanHumicAcidWithCounterIons()
        Dim o = EngineRun.Run(Vmt60Minin(6,
            """Cu+2"",""Concentration""" & vbLf & """Cu+2"",""Bound to DOM""" & vbLf & """Ca+2"",""Bound to DOM""" & vbLf &
            """HA2-Cu(6)(aq)"",""Concentration""" & vbLf & """(6)Ca+2D(aq)"",""Concentration""" & vbLf &
            """(6)Na+1D(aq)"",""Concentration""",
            """NICA-Donnan"",""HS"",""Aqueous"",""-"",1" & vbLf &
            """HA"",""Humic acid"",""Dissolved"",""nicaha_par.txt"",""nicaha_sp.txt"",1,""donnan.txt"",0.02" & vbLf &
            """-"",0,0,2,0,0",
            "1341,6.3E-05,-5,""y"",""HS site 1""" & vbLf & "1342,5.1E-05,-5,""y"",""HS site 2""" & vbLf &
            "998,0,-5,""y"",""DL charge""",
            "6,1" & vbLf & "1008,0,0,""(6)DL charge"""))
        Assert.Equal("no", o.Message(0))
        Near(0.00000000025579488608165673, o.Value(0, "Cu+2", "Concentration"), 0.0005)
        Near(0.0000009996730566770224, o.Value(0, "Cu+2", "Bound to DOM"), 0.0005)
        Near(0.00003415438549792168, o.Value(0, "Ca+2", "Bound to DOM"), 0.0005)
        Near(0.0000006636096300696277, o.Value(0, "HA2-Cu(6)(aq)", "Concentration"), 0.0005)
        Near(0.00002862041844377176, o.Value(0, "(6)Ca+2D(aq)", "Concentration"), 0.0005)
        Near(0.000002685784661439692, o.Value(0, "(6)Na+1D(aq)", "Concentration"), 0.0005)
    End Sub

    ' Job 2: SHM (Idom 5), humic acid 20 mg/L in slot 6 (shm_ha_par.txt, shm_ha_sp.txt): four type-A
    ' sites (6e-5 M, component 1702) in two heterogeneity bands (0.8/0.2, site-set file written
    ' here), H+ release and Ca+2/Cu+2 exchange, plane-0 charge weighted by the gel fraction 0.5,
    ' basic Stern sphere (components 1703/1705, their own rows excluded by type 6); ionic strength
    ' fixed at 0.01. Tolerance: relative 1e-4, potentials 0.01 mV. Suspension mode (one dissolved slot:
    ' the same figures) with the species file behind 101 records of an absent component.
    <Theory>
    <InlineData("Aqueous", 0)>
    <InlineData("Suspension", 101)>
    Public Sub ShmHumicAcidWithHeterogeneityBands(mode As String, padding As Integer)
        Dim sp = String.Concat(Enumerable.Range(1, padding).Select(Function(k) $"{17020000 + k},""X{k}"",0,0,0,0,0,0,0,0,0,2,1,1702,1,7777" & vbLf)) &
            File.ReadAllText(Path.Combine(DataFolder(), "shm_ha_sp.txt"))
        Dim o = EngineRun.Run(Vmt60Minin(5,
            """Cu+2"",""Concentration""" & vbLf & """Cu+2"",""Bound to DOM""" & vbLf & """Ca+2"",""Bound to DOM""" & vbLf &
            """Psi-o(6)"","" """ & vbLf & """Psi-d(6)"","" """,
            """SHM"",""HS"",""" & mode & """,""-"",1" & vbLf &
            """HA"",""Humic acid"",""Dissolved"",""shm_ha_par.txt"",""sp.txt"",0,"""",0.02" & vbLf &
            """-"",0,0,2,0,0",
            "1702,6.0E-05,0,""y"",""HS sites""" & vbLf & "1703,0,0,""y"",""Psi0 HS""" & vbLf & "1705,0,0,""y"",""Psid HS""",
            "6,2" & vbLf & "1703,0,0,""Psi0 HS""" & vbLf & "1705,0,0,""Psid HS""", 0.01),
            "shm_sites.txt", "1" & vbLf & """default"",4,0,0" & vbLf & "1,2,3,4" & vbLf & "2" & vbLf & "0.8,0.2", "sp.txt", sp)
        Assert.Equal("no", o.Message(0))
        Near(0.000000618252673503068, o.Value(0, "Cu+2", "Concentration"))
        Near(0.0000002322035360919498, o.Value(0, "Cu+2", "Bound to DOM"))
        Near(0.000022945874417799193, o.Value(0, "Ca+2", "Bound to DOM"))
        NearAbs(-65.65096575261528, o.Value(0, "Psi-o(6)"), 0.01)
        NearAbs(-49.483062532621396, o.Value(0, "Psi-d(6)"), 0.01)
    End Sub

    ' Job 2, gel: the same humic acid with one band and component 1799, which loads the gel species of
    ' gelbase_2008.txt (Na+, Ca+2, Cu+2; log K = z log Kc - log z, log Kc 2 from shm_ha_par.txt).
    ' Gel total = gel fraction x negative humic charge; gel species take log K - (z - 1) log(total -
    ' free gel); humic charges in the activity terms scaled by free gel / total. Bound to DOM
    ' includes the gel. Tolerance: relative 1e-4, potentials 0.01 mV.
    <Fact>
    Public Sub ShmHumicAcidWithGelSpecies()
        Dim o = EngineRun.Run(Vmt60Minin(5,
            """Cu+2"",""Concentration""" & vbLf & """Cu+2"",""Bound to DOM""" & vbLf & """Ca+2"",""Bound to DOM""" & vbLf &
            """Psi-o(6)"","" """ & vbLf & """Cu+2 gel(6)(aq)"",""Concentration""" & vbLf & """HS gel"",""Concentration""",
            """SHM"",""HS"",""Aqueous"",""-"",1" & vbLf &
            """HA"",""Humic acid"",""Dissolved"",""shm_ha_par.txt"",""shm_ha_sp.txt"",0,"""",0.02" & vbLf &
            """-"",0,0,2,0,0",
            "1702,6.0E-05,0,""y"",""HS sites""" & vbLf & "1703,0,0,""y"",""Psi0 HS""" & vbLf & "1705,0,0,""y"",""Psid HS""" &
            vbLf & "1799,0,-5,""y"",""HS gel""",
            "6,2" & vbLf & "1703,0,0,""Psi0 HS""" & vbLf & "1705,0,0,""Psid HS""", 0.01))
        Assert.Equal("no", o.Message(0))
        Near(0.0000006738271109773192, o.Value(0, "Cu+2", "Concentration"))
        Near(0.00000016306056241503032, o.Value(0, "Cu+2", "Bound to DOM"))
        Near(0.000024710708371224633, o.Value(0, "Ca+2", "Bound to DOM"))
        NearAbs(-70.1390499090808, o.Value(0, "Psi-o(6)"), 0.01)
        Near(0.0000000031207222905854805, o.Value(0, "Cu+2 gel(6)(aq)", "Concentration"))
        Near(0.000002549012732207433, o.Value(0, "HS gel", "Concentration"))
    End Sub

    ' Job 4: a counter-ion (diffuse-layer) database for the SHM humic slot (dl_humic.txt: H+, Na+,
    ' Ca+2, Cu+2 "D" species on 998, slot copy 1008, own row excluded). Gaines-Thomas form: z C_D =
    ' S a (X/S)^z with S the diffuse-layer charge of the sphere. Totals over all species (te "n").
    ' Tolerance: relative 1e-4, potentials 0.01 mV.
    <Fact>
    Public Sub ShmHumicAcidWithCounterIonDatabase()
        Dim o = EngineRun.Run(Vmt60Minin(5,
            """Cu+2"",""Concentration""" & vbLf & """Cu+2"",""Bound to DOM""" & vbLf & """Ca+2"",""Bound to DOM""" & vbLf &
            """Psi-o(6)"","" """ & vbLf & """(6)Ca+2D(aq)"",""Concentration""" & vbLf & """(6)Na+1D(aq)"",""Concentration""",
            """SHM"",""HS"",""Aqueous"",""-"",1" & vbLf &
            """HA"",""Humic acid"",""Dissolved"",""shm_ha_par.txt"",""shm_ha_sp.txt"",1,""dl_humic.txt"",0.02" & vbLf &
            """-"",0,0,2,0,0",
            "1702,6.0E-05,0,""y"",""HS sites""" & vbLf & "1703,0,0,""y"",""Psi0 HS""" & vbLf & "1705,0,0,""y"",""Psid HS""" &
            vbLf & "998,0,-5,""y"",""DL charge""",
            "6,3" & vbLf & "1703,0,0,""Psi0 HS""" & vbLf & "1705,0,0,""Psid HS""" & vbLf & "1008,0,0,""(6)DL charge""", 0.01, "n"))
        Assert.Equal("no", o.Message(0))
        Near(0.0000006723518333166947, o.Value(0, "Cu+2", "Concentration"))
        Near(0.00000016489629889581656, o.Value(0, "Cu+2", "Bound to DOM"))
        Near(0.000025929971617964123, o.Value(0, "Ca+2", "Bound to DOM"))
        NearAbs(-70.17625547301988, o.Value(0, "Psi-o(6)"), 0.01)
        Near(0.000003412567653646858, o.Value(0, "(6)Ca+2D(aq)", "Concentration"))
        Near(0.00000035669630768892875, o.Value(0, "(6)Na+1D(aq)", "Concentration"))
    End Sub
End Class
