Imports System.IO
Public Class Form1

    ''' <summary>
    ''' Form_Load has no Handles clause, so only an explicit call runs it; its End closes the whole
    ''' application right after the form is shown.
    ''' </summary>
    Sub Form_Load()
        Scritto = ""
        Scritto = Scritto & "Fat Evo V.3.0 - Log" & vbNewLine
        Me.Show()
        Me.Refresh()

        End
    End Sub
    ''' <summary>
    ''' Makes two passes over zdata_00 to zdata_98. The first counts the .big archives and deletes
    ''' every old .bh file. The second calls Open_Zbig, Generate_bh and generate_TronkFat in that
    ''' order for each archive. fifa.fat is rebuilt only after all archives are done.
    ''' </summary>
    Sub Rigenera()
        ReDim ExaFAT(500000)
        iFAT = &H648
        Cursor = System.Windows.Forms.Cursors.WaitCursor ' Cursore clessidra.
        Dim Mex As String
        Dim m, sec As Integer
        Dim ms As Integer
        Dim j, c As Short
        Dim lm1, lm2, lnew As Integer
        m = Now.Minute
        sec = Now.Second
        c = 0
        For j = 0 To 98
            Testo = ""
            ' Pads the index to two digits: j = 7 gives "07", j = 42 gives "42".
            If j < 10 Then Testo = "0" + j.ToString Else Testo = j.ToString
            Selected = Dirprogram & "\zdata_" & Testo
            If System.IO.File.Exists(Selected & ".big") Then c = c + 1
            If System.IO.File.Exists(Selected & ".bh") Then System.IO.File.Delete(Selected & ".bh")
        Next
        ' Reserves two extra shares of the bar. With c = 3 each archive adds 20, so the loop stops
        ' at 60 and the final step sets 100. With c = 0 it is 50 and the loop adds nothing.
        Graficpass = 100 / (c + 2)
        TotalFatEntry = 0
        Dim Cont As Decimal
        Cont = 0
        For j = 0 To 98
            Testo = ""
            If j < 10 Then Testo = "0" + j.ToString Else Testo = j.ToString
            Selected = Dirprogram & "\zdata_" & Testo
            If System.IO.File.Exists(Selected & ".big") Then
                Open_Zbig(Selected & ".big", j)
                Generate_bh(Selected & ".bh", j)
                generate_TronkFat(j)
                Cont = Cont + 1
                ProgressBar1.Value = Graficpass * Cont
                Me.Refresh()
            End If
        Next
        If System.IO.File.Exists(Dirprogram & "\fifa.fat") Then System.IO.File.Delete(Dirprogram & "\fifa.fat")
        Generate_fat(Dirprogram & "\fifa.fat")
        ProgressBar1.Value = 100
        Me.Refresh()
        ms = Now.Minute
        lm2 = Now.Second
        ' Counts elapsed seconds from the minute and second fields alone, borrowing a minute when
        ' seconds go negative. From 10:58 to 11:03, lm1 = -55 and lm2 = 1, which become 5 and 0,
        ' so lnew = 6.
        lm1 = lm2 - sec
        lm2 = ms - m
        If lm2 < 0 Then lm2 = lm2 + 60
        If lm1 < 0 Then
            lm1 = lm1 + 60
            lm2 = lm2 - 1
        End If
        If lm2 > 0 Then lm1 = lm1 + (lm2 * 60)
        lnew = lm1 + 1
        Mex = lnew.ToString
        Cursor = System.Windows.Forms.Cursors.Arrow ' Ripristino cursore (mouse = freccia).

    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The label is made transparent and the form repainted before Rigenera blocks the UI
        ' thread, so the splash shows while work runs.
        Label1.BackColor = Color.Transparent
        Me.Refresh()
        Dirprogram = My.Application.Info.DirectoryPath
        Rigenera()
        End
    End Sub
End Class
