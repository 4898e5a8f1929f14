' SC_Besselk0/SC_Besselk1 fill the tables that SC_Besk0/SC_Besk1 evaluate (cylinder shape
' correction). The modules are Friend, so they are reached through the assembly of MintStart.
' The expected K0 and K1 were computed with mpmath; the points cover every range of both functions.
Public Class BesselTests
    <Theory>
    <InlineData(0.5, 0.9244190712276659, 1.656441120003301)>
    <InlineData(1.0, 0.42102443824070834, 0.6019072301972346)>
    <InlineData(2.0, 0.11389387274953344, 0.13986588181652243)>
    <InlineData(3.5, 0.01959889717036849, 0.022239392925923834)>
    <InlineData(5.0, 0.0036910983340425942, 0.004044613445452165)>
    <InlineData(6.0, 0.0012439943280131232, 0.001343919717735509)>
    <InlineData(10.0, 1.778006231616765E-05, 1.8648773453825585E-05)>
    <InlineData(20.0, 5.741237815336525E-10, 5.883057969557038E-10)>
    <InlineData(100.0, 4.656628229175902E-45, 4.6798537356369095E-45)>
    Public Sub BesselK0AndK1MatchReference(x As Double, k0 As Double, k1 As Double)
        Dim solve = GetType(Mintrun_BL.MintStart).Assembly.GetType("Mintrun_BL.modSolve", True)
        solve.GetMethod("SC_Besselk0").Invoke(Nothing, Nothing)
        solve.GetMethod("SC_Besselk1").Invoke(Nothing, Nothing)
        Dim got0 = CDbl(solve.GetMethod("SC_Besk0").Invoke(Nothing, New Object() {x}))
        Dim got1 = CDbl(solve.GetMethod("SC_Besk1").Invoke(Nothing, New Object() {x}))
        Assert.InRange(Math.Abs(got0 / k0 - 1), 0.0, 0.000000000001)
        Assert.InRange(Math.Abs(got1 / k1 - 1), 0.0, 0.000000000001)
    End Sub
End Class
