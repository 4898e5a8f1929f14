' Solid phases and saturation indices (M8) through MintStart.Main on the shipped databases.
' Expected figures: an offline python3/scipy solver written independently of the engine (same
' conventions as AqueousSpeciationTests: Davies b 0.3, neutral log g = 0.1 I, T = t + 273.16,
' log K(T) = log K - dH (298.16 - T)/(298.16 T R ln 10), water activity 1 - 0.017 * sum of the
' totals; a solid held at SI 0 adds an unknown amount to the mass balances).
' Tolerance: relative 1e-4 on concentrations and totals, 1e-4 absolute on SI and log IAP.
Public Class SolidsTests
    Private Const Davies As String = "0,0,1,1,0,0,0,0,1,0,0,0,0"

    ' Ca 1 mM, CO3 2 mM, Cu 10 uM, Cl 2 mM at pH 8 (the solution of jobs 1, 2b and 4a).
    Private Shared ReadOnly CarbonateWater As String = Lines("330,0,-8,""y"",""H+1""", "150,1.0E-03,-3,""y"",""Ca+2""",
        "231,1.0E-05,-5,""y"",""Cu+2""", "140,2.0E-03,-3,""y"",""CO3-2""", "180,2.0E-03,-2.7,""y"",""Cl-1""")

    Private Shared ReadOnly CalciteOutput As String = Lines("""pH""", """Ca+2"",""Concentration""", """Ca+2"",""Total dissolved""",
        """CO3-2"",""Total dissolved""", """Calcite"",""Concentration""", """Calcite"",""Saturation index""")

    ' Ca 0.1 mM, CO3 0.1 mM (jobs 3, 4b, 5).
    Private Shared ReadOnly DiluteWater As String = Lines("330,0,-7,""y"",""H+1""", "150,1.0E-04,-4,""y"",""Ca+2""", "140,1.0E-04,-4,""y"",""CO3-2""")

    ' Job 1: SI = log IAP + log K(T) of type-6 records. Calcite and tenorite: log K - dH Vh;
    ' aragonite: its analyt09.vdb section-1 function f(T) itself (PHREEQC's analytic expression,
    ' formation form). At 10 C the aqueous species of analyt09 section 2 change too.
    <Theory>
    <InlineData(25.0, 0.2674089120385865, -8.21259110517601, 0.12353261139981697, 1.6069077760372898)>
    <InlineData(10.0, 0.04464757700479893, -8.361106232506863, -0.10572148847000307, 1.1683778402024052)>
    Public Sub SaturationIndexAndLogIap(tempC As Double, calciteSi As Double, logIap As Double, aragoniteSi As Double, tenoriteSi As Double)
        Dim o = EngineRun.Run(EngineRun.PlainMinin(Davies, tempC,
            Lines("""pH""", """Calcite"",""Saturation index""", """Calcite"",""log IAP""", """Aragonite"",""Saturation index""",
                  """Aragonite"",""log IAP""", """Tenorite"",""Saturation index"""),
            CarbonateWater, Lines("3,1", "330,8,0,""H+1""")))
        Assert.Equal("no", o.Message(0))
        NearAbs(calciteSi, o.Value(0, "Calcite", "Saturation index"))
        NearAbs(logIap, o.Value(0, "Calcite", "log IAP"))
        NearAbs(logIap, o.Value(0, "Aragonite", "log IAP"))
        NearAbs(aragoniteSi, o.Value(0, "Aragonite", "Saturation index"))
        NearAbs(tenoriteSi, o.Value(0, "Tenorite", "Saturation index"))
    End Sub

    ' Job 2: possible solids precipitate until saturated. (a) gypsum of thermo group 5 from 40 mM
    ' CaSO4 in 0.1 M NaCl, Iprint 1; with Iprint 0 group 5 is not read and the solution stays
    ' supersaturated. (b) calcite of a type-5 line from the carbonate water.
    <Fact>
    Public Sub PossibleSolidsPrecipitateUntilSaturated()
        Dim gypsumRun = Function(flags As String) EngineRun.Run(EngineRun.PlainMinin(flags, 25,
            Lines("""pH""", """Ca+2"",""Concentration""", """Ca+2"",""Total dissolved""", """Gypsum"",""Concentration""", """Gypsum"",""Saturation index"""),
            Lines("330,0,-7,""y"",""H+1""", "150,4.0E-02,-2,""y"",""Ca+2""", "732,4.0E-02,-2,""y"",""SO4-2""",
                  "500,0.1,-1,""y"",""Na+1""", "180,0.1,-1,""y"",""Cl-1"""), Lines("3,1", "330,7,0,""H+1""")))
        Dim o = gypsumRun(Davies)
        Near(0.017155163036915624, o.Value(0, "Ca+2", "Concentration"))
        Near(0.023013607111989326, o.Value(0, "Ca+2", "Total dissolved"))
        Near(0.016986392888010675, o.Value(0, "Gypsum", "Concentration"))
        NearAbs(0, o.Value(0, "Gypsum", "Saturation index"))
        o = gypsumRun("0,0,1,0,0,0,0,0,1,0,0,0,0")
        Near(0.026902325368226017, o.Value(0, "Ca+2", "Concentration"))
        NearAbs(0.3530671192963739, o.Value(0, "Gypsum", "Saturation index"))

        o = EngineRun.Run(EngineRun.PlainMinin(Davies, 25, CalciteOutput, CarbonateWater,
            Lines("3,1", "330,8,0,""H+1""", "5,1", "6015001,0,0,""Calcite""")))
        Assert.Equal("no", o.Message(0))
        Near(0.0006117438266176143, o.Value(0, "Ca+2", "Concentration"))
        Near(0.0006309682727591141, o.Value(0, "Ca+2", "Total dissolved"))
        Near(0.0016309682727591185, o.Value(0, "CO3-2", "Total dissolved"))
        Near(0.0003690317272408855, o.Value(0, "Calcite", "Concentration"))
        NearAbs(0, o.Value(0, "Calcite", "Saturation index"))
    End Sub

    ' Job 3: calcite present (type-4 line). 0.5 mM at pH 7 dissolves fully (undersaturated);
    ' 10 mM at pH 8.3 dissolves until saturated, the rest stays solid.
    <Fact>
    Public Sub FiniteSolidDissolvesFullyOrUntilSaturated()
        Dim o = EngineRun.Run(EngineRun.PlainMinin(Davies, 25, CalciteOutput, DiluteWater,
            Lines("3,1", "330,7,0,""H+1""", "4,1", "6015001,0,0,5.0E-04,""Calcite""")))
        Near(0.0005952459138151895, o.Value(0, "Ca+2", "Concentration"))
        Near(0.0006, o.Value(0, "Ca+2", "Total dissolved"))
        Near(0.0006, o.Value(0, "CO3-2", "Total dissolved"))
        Assert.Equal(0, o.Value(0, "Calcite", "Concentration"))
        NearAbs(-1.476767436186087, o.Value(0, "Calcite", "Saturation index"))
        o = EngineRun.Run(EngineRun.PlainMinin(Davies, 25, CalciteOutput, DiluteWater,
            Lines("3,1", "330,8.3,0,""H+1""", "4,1", "6015001,0,0,1.0E-02,""Calcite""")))
        AssertPartlyDissolved(o)
    End Sub

    Private Shared Sub AssertPartlyDissolved(o As EngineOutput)
        Assert.Equal("no", o.Message(0))
        Near(0.0006745317620300336, o.Value(0, "Ca+2", "Concentration"))
        Near(0.0006867030414124637, o.Value(0, "Ca+2", "Total dissolved"))
        Near(0.0006867030414124637, o.Value(0, "CO3-2", "Total dissolved"))
        Near(0.009413296958587534, o.Value(0, "Calcite", "Concentration"))
        NearAbs(0, o.Value(0, "Calcite", "Saturation index"))
    End Sub

    ' Job 4: CaCO3 (aq) excluded by a type-6 line (carbonate water); calcite at fixed activity
    ' (type-3 line) at pH 7: it dissolves until saturated, Ca and CO3 totals rise by the same amount.
    <Fact>
    Public Sub ExcludedSpeciesAndSolidAtFixedActivity()
        Dim o = EngineRun.Run(EngineRun.PlainMinin(Davies, 25,
            Lines("""pH""", """Ca+2"",""Concentration""", """CaCO3 (aq)"",""Concentration""", """CaHCO3+1"",""Concentration""", """CO3-2"",""Concentration"""),
            CarbonateWater, Lines("3,1", "330,8,0,""H+1""", "6,1", "1501401,0,0,""CaCO3 (aq)""")))
        Assert.Equal(0, o.Value(0, "CaCO3 (aq)"))
        Near(0.0009735701389172896, o.Value(0, "Ca+2"))
        Near(0.00002641391626409013, o.Value(0, "CaHCO3+1"))
        Near(0.000011001639954961716, o.Value(0, "CO3-2"))
        o = EngineRun.Run(EngineRun.PlainMinin(Davies, 25, CalciteOutput, DiluteWater,
            Lines("3,2", "330,7,0,""H+1""", "6015001,0,0,""Calcite""")))
        Near(0.003737107004072056, o.Value(0, "Ca+2", "Concentration"))
        Near(0.0038875939202918804, o.Value(0, "Ca+2", "Total dissolved"))
        Near(0.0038875939202918804, o.Value(0, "CO3-2", "Total dissolved"))
        NearAbs(0, o.Value(0, "Calcite", "Saturation index"))
    End Sub

    ' Job 5: mIsolidoption 1 with liquid/solid ratio 10: component totals and the type-4 amount are
    ' divided by 10, which gives the second case of job 3 (1 mM, 100 mM calcite -> 0.1 mM, 10 mM).
    <Fact>
    Public Sub SolidLiquidRatioDividesTotals()
        Dim o = EngineRun.Run(EngineRun.PlainMinin("0,0,1,1,0,1,0,0,1,0,0,0,0,""-"",10", 25, CalciteOutput,
            Lines("330,0,-7,""y"",""H+1""", "150,1.0E-03,-3,""y"",""Ca+2""", "140,1.0E-03,-3,""y"",""CO3-2"""),
            Lines("3,1", "330,8.3,0,""H+1""", "4,1", "6015001,0,0,0.1,""Calcite""")))
        AssertPartlyDissolved(o)
    End Sub
End Class
