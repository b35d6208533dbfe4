Partial Class frmMenuServiceSettings

    ''' <summary>
    ''' The inspection check sheet of the packing set-up. Each item of
    ''' globals.inspectioncheckitems is asked in turn (Pass sets its bit in status, Fail leaves it
    ''' clear), then the operator's initials. OutputInspectionReports then writes the PDF and CSV
    ''' report to \SDMemory\ADP600\Reports, and the result is shown. Quit or Home at any question
    ''' ends the sheet without a report.
    ''' </summary>
    Public Sub inspchecksheet()
        Dim title As String = "Inspection Check Sheet"
        Dim status As Integer = 0
        Dim answer As Integer
        Dim c As Integer
        Dim itemcount As Integer = globals.inspectioncheckitems.Length

        For c = 0 To itemcount - 1
            answer = globals.msgpopup.showdialog(title, "Check " & (c + 1).ToString & " of " & itemcount.ToString & ":" & vbCrLf & vbCrLf & globals.inspectioncheckitems(c), globals.lang.keyrefsmuli(New Integer() {50, 51}), 6, False, False, False, False, False, True, False, False)
            If answer = 1 Then
                status = status Or (1 << c)
            ElseIf answer <> 2 Then
                Exit Sub
            End If
        Next

        globals.alphain.title = title
        globals.alphain.caption = "Operator initials:"
        globals.alphain.text = ""
        globals.alphain.mintextlen = 1
        globals.alphain.maxtextlen = 5
        globals.alphain.note = ""
        globals.alphain.allownull = False
        globals.alphain.allowcase = True
        globals.alphain.showdialog()
        If globals.alphain.action <> classalphain.alphainaction.enter Then Exit Sub

        OutputInspectionReports(globals.alphain.text, status, globals.inspectioncheckitems)

        Dim result As String
        If status = (1 << itemcount) - 1 Then result = "PASS" Else result = "FAIL"
        globals.msgpopup.showdialog(title, "Inspection result: " & result & vbCrLf & vbCrLf & "The report is saved in \SDMemory\ADP600\Reports.", "", 2, False, False, False, False, False, True, False, False)
    End Sub

End Class
