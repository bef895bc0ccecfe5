Imports System.Threading

Public Class frmGenerateChangesReport
    Inherits J2.myBaseForm

    Friend oPI As PreProcessorPlugin = Nothing

    Private _CTS As CancellationTokenSource = Nothing

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The button is disabled before the call, so a repeat click cannot start a second report.
    ''' </summary>
    Private Sub btnGenerateChangesReport_Click(sender As Object, e As EventArgs) Handles btnGenerateChangesReport.Click
        btnGenerateChangesReport.Enabled = False

        ' oPI starts as Nothing and must be assigned before the click, or this call throws.
        oPI.GenerateChangesReport(Nothing, pbReportProgress)

        Me.Close()
    End Sub
End Class
