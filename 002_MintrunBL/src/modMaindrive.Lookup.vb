' Looks up the message for error code Ierr in error.dbs and, for codes 8 and up other than 14,
' runs outcmp, outspc and, for 13, outpc. The other two routines give an id's 1-based position in
' Idx or Idy, or 0 when absent. Results go to module-level Ermsg, Iadx and Iady.
Partial Module modMaindrive
    Public Sub Erreur()
        Dim A As String


        ' Frees number 13 in case an earlier call left it open.
        FileClose(13)
        FileOpen(13, Rundirectory2 + "\error.dbs", OpenMode.Input)
        Dim I As Integer
        Dim KOU As Integer
        Dim IFF As Integer

Lerr1:
        ' A number missing from the file ends the search with Ermsg empty.
        If EOF(13) Then Ermsg = Nothing : GoTo Lerr3
        A = LineInput(13)
        Ermsg = Nothing
        ' A header such as "MV3.10 12 03" gives code 12 from columns 8-9 and a block of 3 message
        ' lines from columns 11-12.
        If Left(A, 6) = "MV3.10" Then
            IFF = Val(Mid(A, 8, 2))
            KOU = Val(Mid(A, 11, 2))
        End If
        If EOF(13) Then GoTo Lerr3
        ' A block for another code is skipped by reading past its KOU lines.
        If IFF <> Ierr Then
            For I = 1 To KOU
                A = LineInput(13)
            Next I
            GoTo Lerr1
        End If


        For I = 1 To KOU
            A = LineInput(13)
            Ermsg += A
        Next I

        If Ierr >= 8 And Ierr <> 14 Then
            outcmp()
            Lastime = "n"
            outspc()
            If Ierr = 13 Then outpc()
        End If

Lerr3:
        FileClose(13)

        If D2exist Then ChDrive(Driv2)
        ChDir(Rundirectory2)

    End Sub
    Public Sub iadxx(ByRef idtt As Integer)
        Dim I As Integer

        Dim bFound As Boolean

        bFound = False
        For I = 1 To Nnn
            If Idx(I) = idtt Then
                bFound = True
                Exit For
            End If
        Next I

        If Not bFound Then
            Iadx = 0
        Else
            Iadx = I
        End If
    End Sub

    Public Sub iadyy(ByRef idtt As Integer)
        Dim I As Integer

        Dim bFound As Boolean

        Dim nlen As Integer

        ' Idy is searched only over the combined count of Nn(1) to Nn(6), and a total below 1 sets
        ' Iady to 0.
        nlen = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        If nlen < 1 Then
            Iady = 0
            Exit Sub
        End If

        bFound = False
        For I = 1 To nlen
            If Idy(I) = idtt Then
                bFound = True
                Exit For
            End If
        Next I


        If Not bFound Then
            Iady = 0
        Else
            Iady = I
        End If
    End Sub
End Module
