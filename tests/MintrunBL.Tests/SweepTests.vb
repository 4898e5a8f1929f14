Imports System.Globalization

''' <summary>
''' Sweeps, titration, evaporation, irregular sweep and diagram mode (ENGINE.md §2.3, §2.9), each run
''' through MintStart.Main on the shipped databases: Ca 1 mM, Cu 10 µM, Cl 2 mM, CO3 1 mM, 25 °C.
''' Expected figures come from an independent offline speciation (same constants, Davies b 0.3, A from
''' the engine's formula, neutral log γ = 0.1·I, water activity 1 − 0.017·ΣT, Cu+/Cu+2 couple
''' log a(Cu+) = 2.69 + log a(Cu+2) − pe). Every value of every result line is checked: pH and SI within
''' 2e-4, Eh within 0.02 mV, the rest within 2e-4 relative (the engine converges to 1e-4).
''' </summary>
Public Class SweepTests
    Private Const Flags As String = "0,0,1,1,0,0,0,0,1,0,1,0,0" ' Davies, mIcharg 1, mIsweep 1
    Private Const Comps As String = "330,0,-7,""y"",""H+1""" & vbLf & "150,1.0E-03,-3,""y"",""Ca+2""" & vbLf &
        "231,1.0E-05,-5,""y"",""Cu+2""" & vbLf & "180,2.0E-03,-2.7,""y"",""Cl-1""" & vbLf & "140,1.0E-03,-4,""y"",""CO3-2"""
    Private Const Outs As String = """Ca+2"",""Concentration""" & vbLf & """HCO3-1"",""Concentration""" & vbLf &
        """Cu+2"",""Concentration""" & vbLf & """CuCO3 (aq)"",""Concentration""" & vbLf & """Calcite"",""Saturation index"""

    ''' <summary>minin.vda of one sweep problem; sweep holds the lines between the sub-problem count and the output list.</summary>
    Private Shared Function Minin(mulgen As String, nprob As Integer, sweep As String, first As String, outputs As String,
                                  comps As String, typeLines As String, Optional tail As String = "",
                                  Optional header As String = """plain input file""") As String
        Dim o = outputs.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim c = comps.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(vbLf, {header, If(header.StartsWith("""plain"), "", """-""" & vbLf) & "0", """-""", """thermo.vdb""",
            """type6.vdb""", """comp.vdb""", """no""", "25", """Celsius""", "0", """-""", Flags, """MULTI / SWEEP""",
            """" & mulgen & """", nprob.ToString(), sweep, (o.Length + 1).ToString(), first, String.Join(vbLf, o), "0,0,0",
            """Components""", c.Length.ToString(), String.Join(vbLf, c), """end of components""", typeLines, """""",
            """end""", tail}.Where(Function(l) l <> ""))
    End Function

    ''' <summary>Checks the count line, the first type and every value of every result line.</summary>
    Private Shared Sub Check(o As EngineOutput, firstType As String, expected As Double(,))
        Dim n = expected.GetLength(0)
        Assert.Equal(n, o.ProblemCount)
        Assert.Equal(firstType, o.Types(0))
        For p = 0 To n - 1
            Assert.Equal("no", o.Message(p))
            For k = 0 To expected.GetLength(1) - 1
                Dim v = Double.Parse(o.Lines(3 + p)(k), CultureInfo.InvariantCulture), e = expected(p, k)
                Dim absolute = o.Names(k) = "pH" OrElse o.Names(k) = "Eh" OrElse o.Types(k) = "Saturation index"
                Assert.True(Math.Abs(v - e) <= If(absolute, 0.0002 * If(o.Names(k) = "Eh", 100, 1), 0.0002 * Math.Abs(e)),
                            $"problem {p + 1}, {o.Names(k)} {o.Types(k)}: {v} vs {e}")
            Next
        Next
    End Sub

    <Fact>
    Public Sub IncrementSweepOfPHAndOfATotal()
        ' pH 6 to 9 by 1 (the start is the type-3 line's value), then Cu total 10, 30, 50 µM at pH 7
        ' (the start is the component's total).
        Dim o = Run(Minin("Sweep - increment", 4, "1,4,""ACTIVITY"",0,0,0" & vbLf & "330,0" & vbLf & "6,1" & vbLf &
            """Output list""", """pH""", Outs, Comps, "3,1" & vbLf & "330,6,0,""H+1"""))
        Check(o, " ", {{6, 0.0009953541, 0.0003194851, 0.000009009922, 0.0000005835925, -2.480317},
            {7, 0.000987997, 0.0008108751, 0.000003386047, 0.000005511464, -1.083331},
            {8, 0.0009815628, 0.000947916, 0.0000004238856, 0.000008044273, -0.01949805},
            {9, 0.0009429408, 0.0008830556, 0.00000003569938, 0.000006315452, 0.9325723}})
        Assert.Equal("4", o.Lines(0)(0))
        o = Run(Minin("Sweep - increment", 3, "1,3,""TOTAL CONC"",0,0,0" & vbLf & "231,0" & vbLf & "1.0E-05,2.0E-05" & vbLf &
            """Output list""", """Cu+2""", Outs, Comps, "3,1" & vbLf & "330,7,0,""H+1"""))
        Check(o, "Total dissolved", {{0.00001, 0.000987997, 0.0008108751, 0.000003386047, 0.000005511464, -1.083331},
            {0.00003, 0.0009881333, 0.0008018538, 0.00001013341, 0.00001630312, -1.088329},
            {0.00005, 0.0009882659, 0.0007930853, 0.00001684599, 0.00002679351, -1.093251}})
    End Sub

    <Fact>
    Public Sub TitrationAddsTheTitrantInSteps()
        ' 100 mL of Ca 1 mM, CO3 1 mM, Cl 0.1 mM at free pH; titrant HCl 0.02 M (two components),
        ' 5 mL a step, first added in the second sub-problem (mTitrsecond 1): totals (T0·100 + k·0.1)/(100 + 5k).
        Dim o = Run(Minin("Titration/mixing", 4, "2,4,""TOTAL CONC"",100,5,1" & vbLf & "330,0.02" & vbLf & "180,0.02" & vbLf &
            "1,0" & vbLf & """Output list""", """pH""", """Ca+2"",""Concentration""" & vbLf & """HCO3-1"",""Concentration""" & vbLf &
            """H2CO3* (aq)"",""Concentration""" & vbLf & """Cl-1"",""Total dissolved""" & vbLf & """Calcite"",""Saturation index""",
            "330,0,-10,""y"",""H+1""" & vbLf & "150,1.0E-03,-3,""y"",""Ca+2""" & vbLf & "180,1.0E-04,-4,""y"",""Cl-1""" & vbLf &
            "140,1.0E-03,-4,""y"",""CO3-2""", ""))
        Check(o, " ", {{10.42494, 0.0006982037, 0.0002834124, 0.00000002264532, 0.0001, 1.751098},
            {8.124589, 0.0009335447, 0.0009122576, 0.00001451162, 0.001047619, 0.07821339},
            {4.69878, 0.0009088101, 0.00002092341, 0.0008878867, 0.001909091, -4.997193},
            {3.088521, 0.0008695589, 0.0000005058239, 0.0008690531, 0.002695652, -8.257577}})
    End Sub

    <Fact>
    Public Sub NoIncrementSweepAndEvaporationUseTheGivenValues()
        ' pH 9, 9.5, 10 listed in minin.vda (mode and id are read only with the 3.1 header, taken from the engine's source).
        Dim header = """" & HeaderLiteral("3.1") & """"
        Dim o = Run(Minin("Sweep - no increment", 3, """Sweepvalues:""" & vbLf & """ACTIVITY"",330" & vbLf & "9,9.5,10" & vbLf &
            """Output list""", """pH""", Outs, Comps.Replace(",""y"",", ",""y"",""y"","), "3,1" & vbLf & "330,7,0,""H+1""",
            header:=header))
        Check(o, " ", {{9, 0.0009429408, 0.0008830556, 0.00000003569938, 0.000006315452, 0.9325723},
            {9.5, 0.000879136, 0.0007398719, 0.000000007973732, 0.00000374109, 1.325734},
            {10, 0.0007828407, 0.0004980395, 0.00000000123962, 0.000001236888, 1.603059}})
        ' CO2 (g) at log P -3.5 to -2 over 1 mM CaCl2 (figures: each pressure as a single problem).
        o = Run(Minin("Sweep - no increment", 4, """Sweepvalues:""" & vbLf & """ACTIVITY"",3301403" & vbLf & "-3.5,-3,-2.5,-2" &
            vbLf & """Output list""", """CO2 (g)""", Lines("""pH"",""""", """HCO3-1"",""Concentration""", """H2CO3* (aq)"",""Concentration"""),
            Lines("330,0,-7,""y"",""y"",""H+1""", "150,1.0E-03,-3,""y"",""y"",""Ca+2""", "180,2.0E-03,-2.7,""y"",""y"",""Cl-1""",
            "140,0,-4,""y"",""y"",""CO3-2"""), "3,1" & vbLf & "3301403,18.147,0,-3.5,""CO2 (g)""", header:=header))
        Check(o, "Partial pressure", {{0.0003162278, 5.655377, 0.000002309047, 0.00001080633},
            {0.001, 5.405692, 0.000004109176, 0.00003417259}, {0.003162278, 5.155802, 0.000007309325, 0.0001080631},
            {0.01, 4.905831, 0.00001299958, 0.0003417252}})
        ' Evaporation factors 1, 2, 5 at pH 7; the TD label makes the first entry the total dissolved.
        o = Run(Minin("Evaporation", 3, """Sweepvalues: (Total dissolved)""" & vbLf & "1,2,5" & vbLf & """Output list""",
            """Cu+2""", Outs, Comps, "3,1" & vbLf & "330,7,0,""H+1"""))
        Check(o, "Total dissolved", {{0.00001, 0.000987997, 0.0008108751, 0.000003386047, 0.000005511464, -1.083331},
            {0.00002, 0.001957032, 0.001610501, 0.000004733928, 0.00001360603, -0.5392173},
            {0.00005, 0.004781943, 0.00395793, 0.000006979441, 0.0000399326, 0.1487783}})
    End Sub

    <Fact>
    Public Sub IrregularSweepTakesOneValuePerTitrantAndSubProblem()
        ' Titrant list (type 6: pH, type 4: Cu total), then pH and Cu total for each sub-problem.
        Dim o = Run(Minin("Irregular sweep", 3, """Output list""", """pH""", Outs & vbLf & """Cu+2"",""Total dissolved""",
            Comps, "3,1" & vbLf & "330,7,0,""H+1""", "2" & vbLf & "6,330" & vbLf & "4,231" & vbLf & "6.5,1.0E-05" & vbLf &
            "7.5,3.0E-05" & vbLf & "8.2,2.0E-06"))
        Check(o, " ", {{6.5, 0.0009913826, 0.0005928462, 0.000006683629, 0.000002526051, -1.715999, 0.00001},
            {7.5, 0.0009856667, 0.0009016601, 0.000003838614, 0.00002192608, -0.5391391, 0.00003},
            {8.2, 0.0009785185, 0.0009555381, 0.00000005329154, 0.000001615537, 0.1825736, 0.000002}})
    End Sub

    <Fact>
    Public Sub IrregularSweepSolvesEachSubProblemAtItsTemperature()
        ' Temperature item (type 2) 25, 10, 40, 10 °C at pH 8 (figures: the same water as single problems at 25, 10, 40 °C).
        Dim o = Run(HardWater(4, Lines("1", "2,2", "25", "10", "40", "10")))
        Check(o, " ", {{8, 0.001839956, 0.002812507, 0.00001794337, 0.000006191624, 0.6418822},
            {8, 0.001878868, 0.002837269, 0.00001247791, 0.000003410786, 0.4258522},
            {8, 0.001794274, 0.002771957, 0.00002278156, 0.000009673115, 0.7941555},
            {8, 0.001878868, 0.002837269, 0.00001247791, 0.000003410786, 0.4258522}})
    End Sub

    <Fact>
    Public Sub IrregularSweepAppliesTheTemperatureBeforeTheItemsListedAheadOfIt()
        ' pH item listed before the temperature item: pH 6.8 / 10 °C, 7.9 / 40 °C, 8.6 / 15 °C (figures: the same water
        ' solved alone at that pH and temperature).
        Check(Run(HardWater(3, Lines("2", "6,330", "2,2", "6.8,10.0", "7.9,40.0", "8.6,15.0"))), " ",
            {{6.8, 0.001900682, 0.002086212, 0.0000005761668, 0.0000001606697, -0.8992575},
            {7.9, 0.001801789, 0.002773513, 0.00001810873, 0.000007703219, 0.6961133},
            {8.6, 0.00182451, 0.002784451, 0.00005597384, 0.00001640732, 1.089043}})
    End Sub

    ''' <summary>Irregular sweep of nprob sub-problems of a hard carbonate water at pH 8; tail holds the items and values.</summary>
    Private Shared Function HardWater(nprob As Integer, tail As String) As String
        Return Minin("Irregular sweep", nprob, """Output list""", """pH""", Lines("""Ca+2"",""Concentration""",
            """HCO3-1"",""Concentration""", """CO3-2"",""Concentration""", """MgCO3 (aq)"",""Concentration""", """Calcite"",""Saturation index"""),
            Lines("330,0,-7,""y"",""H+1""", "150,2.0E-03,-3,""y"",""Ca+2""", "460,1.0E-03,-3,""y"",""Mg+2""", "500,1.0E-03,-3,""y"",""Na+1""",
            "180,3.0E-03,-2.5,""y"",""Cl-1""", "732,5.0E-04,-3.3,""y"",""SO4-2""", "140,3.0E-03,-3,""y"",""CO3-2"""),
            "3,1" & vbLf & "330,8,0,""H+1""", tail)
    End Function

    <Fact>
    Public Sub IrregularSweepTakesEhInMillivolts()
        ' Eh item (type 8) 50, 150, 250 mV at pH 7.5, Cu+/Cu+2 couple (figures: the same water solved alone at pe 0.845224,
        ' 2.535672, 4.22612).
        Dim o = Run(Minin("Irregular sweep", 3, """Output list""", """pH""", Lines("""Eh"",""mV""", """Cu+2"",""Concentration""",
            """Cu+1"",""Concentration"""), Lines("330,0.0,-7.0,""y"",""H+1""", "231,2e-05,-5.0,""y"",""Cu+2""", "500,0.005,-2.3,""y"",""Na+1""",
            "180,0.005,-2.3,""y"",""Cl-1""", "140,0.0005,-3.5,""y"",""CO3-2""", "1,0.0,-1.0,""y"",""e-1""", "230,0.0,-8.0,""y"",""Cu+1"""),
            Lines("3,2", "330,7.5,0,""H+1""", "1,0.845224,0,""e-1"""), Lines("1", "8,1", "50.0", "150.0", "250.0")))
        Check(o, " ", {{7.5, 50, 0.000000030020, 0.0000016644}, {7.5, 150, 0.0000010997, 0.0000012436},
            {7.5, 250, 0.0000039935, 0.000000092088}})
    End Sub

    <Fact>
    Public Sub IrregularSweepRebuildsTheSurfaceSitesOfEachComponent()
        ' Surface 1 solid concentration (type 17) 0.3, 0.3, 0.6 g/L of hydrous ferric oxide (DLM, I fixed at 0.02 M), the
        ' potential component listed before the sites (figures: the same water alone at 6e-4 and 1.2e-3 M =FeOH).
        Dim o = Run(Lines("""" & HeaderLiteral("3.1") & """", """-""", "0", """-""", """thermo.vdb""", """type6.vdb""", """comp.vdb""",
            """no""", "25", """Celsius""", "0.02", """-""", "0,0,1,1,0,0,1,0,1,0,1,0,0", """MULTI / SWEEP""", """Irregular sweep""", "3",
            """Output list""", "4", """pH""", """Cu+2"",""Total sorbed""", """Cu+2"",""Total dissolved""", """Psi-o(1)"","" """, "4,1,7",
            "0.3,600,0,0,1,""Plane"",0,""hfo_dlm.vdb"",0,0,"""",""""", """Components""", "6", "330,0,-6,""y"",""n"",""H+1""",
            "231,2.0E-05,-5,""y"",""n"",""Cu+2""", "500,0.02,-2,""y"",""n"",""Na+1""", "180,0.02,-2,""y"",""n"",""Cl-1""",
            "1601,0,-1.9,""y"",""n"",""Psi0""", "1611,6E-4,-4,""y"",""n"",""=FeOH""", """end of components""", "3,1", "330,6,0,""H+1""",
            "6,1", "1601,0,0,""Psi1601""", """""", """end""", "1", "17,0", "0.3", "0.3", "0.6"))
        Assert.Equal(3, o.ProblemCount)
        For p = 0 To 2
            Assert.Equal("no", o.Message(p))
            Near({0.0000187391, 0.0000187391, 0.0000193768}(p), o.Value(p, "Cu+2", "Total sorbed"))
        Next
    End Sub

    <Fact>
    Public Sub DiagramRunsEveryPointOfTheSecondAxis()
        ' pH 6, 7, 8 at Eh 100 mV and at 300 mV (y axis: 2 points, start 100, step 200; the first
        ' point is the type-3 pe, 100 mV = pe 1.690448 at 298.16 K), Cu+/Cu+2 couple present.
        Dim folder = PrepareFolder(Minin("Sweep - increment", 3, "1,3,""ACTIVITY"",0,0,0" & vbLf & "330,0" & vbLf & "6,1" & vbLf &
            """Diagram""" & vbLf & """Predominance""" & vbLf & """Eh""" & vbLf & "2" & vbLf & "100,200" & vbLf & "2" & vbLf &
            """Cu+2""" & vbLf & """Cu+1""" & vbLf & """Output list""", """pH""", """Eh"",""mV""" & vbLf &
            """Cu+2"",""Concentration""" & vbLf & """Cu+1"",""Concentration""" & vbLf & """CuCl2-1"",""Concentration""" & vbLf &
            """Cu+2"",""Total dissolved""", Comps & vbLf & "1,0,-1.69,""y"",""e-1""" & vbLf & "230,0,-8,""y"",""Cu+1""",
            "3,2" & vbLf & "330,6,0,""H+1""" & vbLf & "1,1.690448,0,""e-1"""))
        Call New Mintrun_BL.MintStart().Main(folder)
        Dim o = EngineOutput.Read(Path.Combine(folder, "vmint.ou2"))
        Check(o, " ", {{6, 100, 0.0000002818371, 0.000002341742, 0.00000215834, 0.0000003127437},
            {7, 100, 0.0000002702324, 0.000002231235, 0.000002048873, 0.0000007972598},
            {8, 100, 0.0000001735873, 0.000001430743, 0.000001316528, 0.000004094803},
            {6, 300, 0.000008894914, 0.00000003072937, 0.00000002857944, 0.000009872327},
            {7, 300, 0.000003369833, 0.00000001157285, 0.00000001072162, 0.000009952061},
            {8, 300, 0.0000004236308, 0.000000001452552, 0.000000001344356, 0.000009993988}})
        Assert.Equal({"3", "6"}, o.Lines(0).ToArray())
        Assert.Equal({"""This is a multi-problem / sweep file. Below is information on selected sweep results""",
            """This file contains 3 problems""", """Sweep - increment"",""Output list"",""Output list"",""pH""",
            """Eh"",""mV""", """Cu+2"",""Concentration""", """Cu+1"",""Concentration""", """CuCl2-1"",""Concentration""",
            """Cu+2"",""Total dissolved"""}, File.ReadAllLines(Path.Combine(folder, "vmint2.out")))
        Directory.Delete(folder, True)
    End Sub
End Class
