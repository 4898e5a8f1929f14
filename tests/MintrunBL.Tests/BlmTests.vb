' Biotic ligand model (BLM) through MintStart.Main on the shipped databases and blm.vdb (Cu, Daphnia
' magna, acute 48-h EC50; De Schamphelaere and Janssen 2002). Water: Na 1 mM, Ca 1 mM, Mg 0.5 mM,
' Cl 3 mM, CO3 1 mM, Cu 0.2 uM, 25 C, Davies. Expected figures come from an offline solver
' (python3/scipy) written independently of the engine, with the same constants (thermo.vdb group 2,
' blm.vdb) and the engine's documented conventions: Davies b 0.3 with A from its formula, neutral
' log g = 0.1 I, water activity 1 - 0.017 * sum of totals, BL species without activity correction,
' BL total 1e-16 M. f = (Cu-BL + CuOH-BL) / 1e-16. Q* = the log K at which a toxic species would hold
' half of the sites: log10((1 + sum of K a over the non-toxic BL species) / a(Cu+2)) for Cu-BL, less
' log10(a(H2O) / a(H+)) for CuOH-BL, which is the toxic species the engine reports (the last of its
' list). Tolerance: relative 1e-4 on f and concentrations, 1e-4 absolute on Q* and pH.
Public Class BlmTests

    ' The newest header layout (modMaindrive.Input.vb): the only one that reads the BLM mode and endpoint.
    Private Shared ReadOnly Header As String = """" & HeaderLiteral("3.1") & """"
    Private Const FixedPh As String = "3,1" & vbLf & "330,7.5,0,""H+1"""

    Private Shared Function Minin(mode As String, value As Double, cuFlag As String, hydrogen As String,
                                  typeLines As String, Optional sweep As String = Nothing) As String
        Dim list = If(sweep Is Nothing,
            """Only multi""" & vbLf & "1" & vbLf & """Output list""" & vbLf & "4" & vbLf & """pH""",
            """Sweep - increment""" & vbLf & "4" & vbLf & sweep & vbLf & """Output list""" & vbLf & "4" & vbLf & """Cu+2""")
        Dim types = If(typeLines = "", "", typeLines & vbLf)
        Return String.Join(vbLf, {Header, """-""", "0", """-""", """thermo.vdb""", """type6.vdb""", """comp.vdb""",
            """no""", "25", """Celsius""", "0", """-""",
            "0,0,1,1,0,0,0,0,1,0," & If(sweep Is Nothing, "0", "1") & ",0,0", """MULTI / SWEEP""", list,
            """Cu+2"",""Total dissolved""", """f (BLM)"","" """, """Q* (BLM)"","" """, "0,0,0",
            """BLM included in this problem""", """blm.vdb""", value.ToString(Globalization.CultureInfo.InvariantCulture),
            """-""", """" & mode & """", """Cu / Daphnia magna / Acute EC50""", """Components""", "8",
            hydrogen,
            "500,1.0E-03,-3,""y"",""n"",""Na+1""",
            "150,1.0E-03,-3,""y"",""n"",""Ca+2""",
            "460,5.0E-04,-3.3,""y"",""n"",""Mg+2""",
            "231," & If(sweep Is Nothing, "2.0E-07", "1.0E-07") & ",-7,""y"",""" & cuFlag & """,""Cu+2""",
            "180,3.0E-03,-2.5,""y"",""n"",""Cl-1""",
            "140,1.0E-03,-3,""y"",""n"",""CO3-2""",
            "127,1.0E-16,-16,""y"",""n"",""BL-1""",
            """end of components"""}) & vbLf & types & """""" & vbLf & """end""" & vbLf
    End Function

    Private Const HFixed As String = "330,0,-7.5,""y"",""n"",""H+1"""

    Private Shared Sub Check(o As EngineOutput, problem As Integer, f As Double, q As Double, cuTotal As Double)
        Assert.Equal("no", o.Message(problem))
        Near(f, o.Value(problem, "f (BLM)"))
        NearAbs(q, o.Value(problem, "Q* (BLM)"))
        Near(cuTotal, o.Value(problem, "Cu+2", "Total dissolved"))
    End Sub

    ' Job 1: f mode, the fraction of the sites held by Cu at pH 7.5 (both f and Q* entries carry f).
    <Fact>
    Public Sub FModeGivesFractionOfSitesHeldByCopper()
        Dim o = EngineRun.Run(Minin("f", 0, "n", HFixed, FixedPh))
        Check(o, 0, 0.30879546372680994, 0.30879546372680994, 0.0000002)
    End Sub

    ' Job 2: Cu flagged "t" with f fixed at f50 0.39: the Cu total dissolved is the predicted EC50.
    <Fact>
    Public Sub FixedFractionPredictsEffectConcentration()
        Dim o = EngineRun.Run(Minin("f", 0.39, "t", HFixed, FixedPh))
        Check(o, 0, 0.39, 0.39, 0.0000002862236049102338)
    End Sub

    ' Job 3: Q* mode at fixed pH 7.5 and at free pH (H+ total 1 mM, pH 8.09 from the balances; the
    ' H-BL term then takes a(H+) once: modOutput.vb added the fixed pH to it in both cases).
    <Theory>
    <InlineData("330,0,-7.5,""y"",""n"",""H+1""", True, 7.5, 0.9741255269508625)>
    <InlineData("330,1.0E-03,-8.3,""y"",""n"",""H+1""", False, 8.089970130939562, 0.9501580789212278)>
    Public Sub QStarMode(hydrogen As String, fixedPh As Boolean, pH As Double, q As Double)
        Dim o = EngineRun.Run(Minin("Q*", 0, "n", hydrogen, If(fixedPh, BlmTests.FixedPh, "")))
        NearAbs(pH, o.Value(0, "pH"))
        Check(o, 0, q, q, 0.0000002)
    End Sub

    ' Job 4: increment sweep of the Cu total (0.1 to 0.4 uM) giving f along the sweep.
    <Fact>
    Public Sub CopperSweepGivesFractionAlongTheSweep()
        Dim o = EngineRun.Run(Minin("f", 0, "n", HFixed, FixedPh, "1,4,""TOTAL CONC"",0,0,0,231,0,1.0E-07,1.0E-07"))
        Assert.Equal(4, o.ProblemCount)
        Dim f = {0.1825910667106648, 0.30879546372680994, 0.4012390796060118, 0.47187067097380536}
        For p = 0 To 3
            Check(o, p, f(p), f(p), 0.0000001 * (p + 1))
        Next
    End Sub
End Class
