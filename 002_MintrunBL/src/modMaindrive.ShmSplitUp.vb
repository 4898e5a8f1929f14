' Expands species entries from the SHM calculation, held in the parallel arrays Idx, T, X and Gx,
' into per-site and per-form entries appended after position ii. A first pass handles codes 1702
' to 2202 in steps of 100 and a second handles 1701 to 2201. Each pass finds a code among the
' first ii entries, relabels it, scales its T and X, and appends new entries. ii and j are ByRef
' and come back holding the new last position, and Gx is set to Log10 of X for every entry
' written.
Partial Module modMaindrive
    ' Subroutine that takes output from SHM performance and splits
    ' up components into detailed composition
    Public Sub SHM_SplitUpComponents(ByRef ii As Integer, ByRef j As Integer)
        ' ii is the last gas on input
        ' j is the last gas on output
        Dim i As Integer, finder As Integer
        Dim baseg As Integer
        Dim Pm As Integer
        Dim f1 As Double, f2 As Double, e1 As Double
        Dim z1 As Integer
        ' Split up V2 components
        baseg = 1702
        Do
            finder = 0
            For i = 1 To ii
                If (Idx(i) = baseg) Then
                    finder = i
                    Exit For
                End If
            Next i
            If (finder) Then
                ' Integer assignment rounds: 1702 gives 6.02, stored as 6.
                z1 = (baseg - 1100) / 100
                Idx(finder) = baseg + 9
                ' f1 and e1 sum to one fourth of the total per site: 4*f1 + 4*e1 = (10 + 0.1*m)/f2
                ' = 1. With mConcb = 0, f1 = 0.25 and e1 = 0.
                f2 = 10 + 0.1 * mConcb(z1)
                f1 = 2.5 / f2
                e1 = 0.025 * mConcb(z1) / f2
                If (e1 > 0) Then
                    SHM_Nosites(z1) = 8
                Else
                    SHM_Nosites(z1) = 4
                End If
                For Pm = 1 To SHM_Hetsitei
                    For i = 1 To 7
                        ' With e1 = 0, only forms 1 to 3 are appended, matching the four sites set
                        ' above.
                        If ((i = 4 And e1 = 0)) Then
                            Exit For
                        End If
                        ii = ii + 1
                        ' Sites are 20 codes apart, so for 1702 with Pm = 2 and i = 1 the code is
                        ' 1732.
                        Idx(ii) = baseg + 9 + i + (Pm - 1) * 20
                        If (i < 3.5) Then
                            T(ii) = mSitefraction(Pm) * T(finder) * f1
                            X(ii) = mSitefraction(Pm) * X(finder) * f1
                        Else
                            T(ii) = mSitefraction(Pm) * T(finder) * e1
                            X(ii) = mSitefraction(Pm) * X(finder) * e1
                        End If
                        Gx(ii) = Log10(X(ii))
                    Next i
                Next Pm
                If (SHM_Hetsitei > 1) Then
                    For i = 2 To SHM_Hetsitei
                        ii = ii + 1
                        Idx(ii) = baseg + 9 + 20 * (i - 1)
                        T(ii) = mSitefraction(i) * T(finder) * f1
                        X(ii) = mSitefraction(i) * X(finder) * f1
                        Gx(ii) = Log10(X(ii))
                    Next i
                End If
                ' The original entry is scaled last, because the steps above still need its
                ' unscaled T and X.
                T(finder) = mSitefraction(1) * T(finder) * f1
                X(finder) = mSitefraction(1) * X(finder) * f1
                Gx(finder) = Log10(X(finder))
                j = ii
            End If
            baseg = baseg + 100
        Loop While (baseg <= 2202)
        ' Split up V1 components
        baseg = 1701
        Do
            finder = 0
            For i = 1 To ii
                If (Idx(i) = baseg) Then
                    finder = i
                    Exit For
                End If
            Next i
            If (finder) Then
                z1 = (baseg - 1100) / 100
                Idx(finder) = baseg + 80
                ' Keeps the unscaled values, since T(finder) and X(finder) are overwritten next.
                f1 = T(finder)
                f2 = X(finder)
                T(finder) = f1 * mSitefraction(1)
                X(finder) = f2 * mSitefraction(1)
                Gx(finder) = Log10(X(finder))
                For Pm = 2 To SHM_Hetsitei
                    ii = ii + 1
                    Idx(ii) = baseg + 80 + Pm - 1
                    T(ii) = mSitefraction(Pm) * f1
                    X(ii) = mSitefraction(Pm) * f2
                    Gx(ii) = Log10(X(ii))
                Next Pm
                j = ii
            End If
            baseg = baseg + 100
        Loop While (baseg <= 2201)
    End Sub
End Module
