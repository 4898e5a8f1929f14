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
        AqueousSpeciationTests.Near(cu, o.Value(0, "Cu+2", "Concentration"), 0.0005)
        AqueousSpeciationTests.Near(cuDom, o.Value(0, "Cu+2", "Bound to DOM"), 0.0005)
        AqueousSpeciationTests.Near(caDom, o.Value(0, "Ca+2", "Bound to DOM"), 0.0005)
        AqueousSpeciationTests.Near(freeSites, o.Value(0, "DOM1", "Concentration"), 0.0005)
    End Sub
End Class
