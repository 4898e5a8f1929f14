' Aqueous speciation through MintStart.Main on the shipped databases (002_MintrunBL/data).
' Expected figures come from an offline solver (python3/scipy) written independently of the
' engine, with the same constants and the engine's documented conventions (ENGINE.md): Davies
' b 0.3, neutral log g = 0.1 I, T = t + 273.16, water activity log10(1 - 0.017 * sum of totals).
' Tolerance: relative 1e-4 on concentrations and activities, 1e-4 absolute on logs and SI.
Public Class AqueousSpeciationTests

    ' Job 1: the shipped example (fresh water at pH 7.5, Davies, 25 C, "Only multi").
    <Fact>
    Public Sub ShippedExampleAtFixedPhWithDavies()
        Dim o = EngineRun.Run(File.ReadAllText(Path.Combine(EngineRun.DataFolder(), "minin.vda")))
        Assert.Equal("no", o.Message(0))
        NearAbs(7.5, o.Value(0, "pH"))
        Near(0.0004740322681765638, o.Value(0, "Ca+2", "Concentration"))
        Near(0.00000752430333746827, o.Value(0, "CaHCO3+1", "Concentration"))
        Near(0.0000008875488820502276, o.Value(0, "CaCO3 (aq)", "Concentration"))
        Near(0.001112384295359282, o.Value(0, "HCO3-1", "Concentration"))
        Near(0.000002013502593059847, o.Value(0, "CO3-2", "Concentration"))
        Near(0.00000011154772531799153, o.Value(0, "Cu+2", "Concentration"))
        Near(0.00000008547994998916831, o.Value(0, "Cu+2", "Activity"))
        NearAbs(-7.068135740595879, o.Value(0, "Cu+2", "Log Activity"))
        Near(0.0000007759702909447787, o.Value(0, "CuCO3 (aq)", "Concentration"))
        Near(0.000001, o.Value(0, "Cu+2", "Total dissolved"))
        NearAbs(-0.7714328192574076, o.Value(0, "Calcite", "Saturation index"))
        NearAbs(0.28782881191133214, o.Value(0, "Tenorite", "Saturation index"))
        NearAbs(0.3580133578964029, o.Value(0, "Malachite", "Saturation index"))
    End Sub

    ' Job 1 with 1100 more species (type-2 block of the second section, Na+ and Cl- at log K -40): the
    ' rows fit the species tables (up to 4000) and leave the example's figures as they were.
    <Fact>
    Public Sub ManyAddedSpeciesLeaveTheExampleAsItWas()
        Dim extra = String.Join(vbLf, Enumerable.Range(1, 1100).Select(Function(k) $"{8000000 + k},""X{k}"",0,-40,1,0,0,0,0,0,0,2,1,500,1,180"))
        Dim o = EngineRun.Run(File.ReadAllText(Path.Combine(EngineRun.DataFolder(), "minin.vda")).Replace("""end""", "2,1100" & vbLf & extra & vbLf & """end"""))
        Assert.Equal("no", o.Message(0))
        Near(0.0004740322681765638, o.Value(0, "Ca+2", "Concentration"))
        Near(0.00000011154772531799153, o.Value(0, "Cu+2", "Concentration"))
    End Sub

    Private Const SaltWaterOutput As String =
        """pH""" & vbLf & """Cu+2"",""Concentration""" & vbLf & """CuCl+1"",""Concentration""" & vbLf &
        """HCO3-1"",""Concentration""" & vbLf & """Ca+2"",""Activity""" & vbLf & """CO3-2"",""Concentration""" & vbLf &
        """CuOH+1"",""Concentration"""
    Private Const SaltWater As String =
        "330,0,-7,""y"",""H+1""" & vbLf & "500,5.0E-02,-1.3,""y"",""Na+1""" & vbLf & "150,1.0E-03,-3,""y"",""Ca+2""" & vbLf &
        "231,1.0E-05,-5,""y"",""Cu+2""" & vbLf & "180,5.2E-02,-1.3,""y"",""Cl-1""" & vbLf & "140,1.0E-03,-4,""y"",""CO3-2"""

    ' Job 2: a component that takes no activity correction (BL-1, total 1e-16) listed ahead of the
    ' ions changes nothing under Davies or SIT: the ionic strength still counts the ions after it,
    ' and SIT still gives their pairs the charge default.
    <Theory>
    <InlineData(1)>
    <InlineData(3)>
    Public Sub UncorrectedComponentListedFirst(kkdav As Integer)
        Dim flags = $"0,0,1,1,0,0,0,0,{kkdav},0,0,0,0"
        Dim types = "3,1" & vbLf & "330,7,0,""H+1"""
        Dim plain = EngineRun.Run(EngineRun.PlainMinin(flags, 25, SaltWaterOutput, SaltWater, types))
        Dim o = EngineRun.Run(EngineRun.PlainMinin(flags, 25, SaltWaterOutput, "127,0,-16,""y"",""BL-1""" & vbLf & SaltWater, types))
        Assert.Equal("no", o.Message(0))
        Near(plain.Value(0, "Cu+2", "Concentration"), o.Value(0, "Cu+2", "Concentration"), 0.00001)
        Near(plain.Value(0, "Ca+2", "Activity"), o.Value(0, "Ca+2", "Activity"), 0.00001)
    End Sub

    ' Job 2: 0.05 M NaCl water at pH 7 under extended Debye-Hueckel (Kkdav 2), SIT (Kkdav 3, the
    ' shipped sit_eta.txt; unlisted cation-anion pairs take the charge default, like charges 0;
    ' water activity from the SIT osmotic coefficient) and Davies at a fixed ionic strength of 0.1.
    <Theory>
    <InlineData(2, 0, 0.0, 0.000004669178276358758, 0.00000018152663253062056, 0.0008216240248041217, 0.00046069660235376563, 0.0000006867918832702395, 0.0000008662233181550267)>
    <InlineData(3, 0, 0.0, 0.00000479273578882982, 0.0000001783910802393264, 0.0008212557655933825, 0.0004504913424657678, 0.0000007123087514863469, 0.0000008397451526161814)>
    <InlineData(1, 1, 0.1, 0.000005353435246320544, 0.00000016406310860586382, 0.0008325440179617437, 0.0003696611452171886, 0.0000008196432674696476, 0.0000008103008523238963)>
    Public Sub ActivityModels(kkdav As Integer, isopt As Integer, fions As Double, cu As Double, cuCl As Double,
                              hco3 As Double, caActivity As Double, co3 As Double, cuOH As Double)
        Dim flags = $"0,0,1,1,0,0,{isopt},0,{kkdav},0,0,0,0"
        Dim o = EngineRun.Run(EngineRun.PlainMinin(flags, 25, SaltWaterOutput, SaltWater, "3,1" & vbLf & "330,7,0,""H+1""", fions))
        Assert.Equal("no", o.Message(0))
        Near(cu, o.Value(0, "Cu+2", "Concentration"))
        Near(cuCl, o.Value(0, "CuCl+1", "Concentration"))
        Near(hco3, o.Value(0, "HCO3-1", "Concentration"))
        Near(caActivity, o.Value(0, "Ca+2", "Activity"))
        Near(co3, o.Value(0, "CO3-2", "Concentration"))
        Near(cuOH, o.Value(0, "CuOH+1", "Concentration"))
    End Sub
End Class
