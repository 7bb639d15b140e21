''' <summary>
''' Hands up to three command-line arguments to the main form's setters, in order. If every setter
''' that counts accepts its argument, generation runs directly without showing the form. Otherwise,
''' or when no arguments are given, the form opens for interactive use.
''' </summary>
Module modMain
    <STAThread>
    Public Sub Main(ByVal args As String())
        Dim objMain As frmMain
        Dim blnArgumentError As Boolean
        Dim blnSuccess As Boolean

        objMain = New frmMain
        blnArgumentError = False
        blnSuccess = False
        If args.Count > 0 Then
            blnArgumentError = Not objMain.SetLineScanXML(args(0))
            If args.Count > 1 Then
                ' A failure from this setter or the earlier one keeps the error flag set.
                blnArgumentError = Not (objMain.SetTSeriesXML(args(1)) AndAlso Not blnArgumentError)
                If args.Count > 2 Then
                    ' blnSuccess becomes true only when a third argument is given and accepted. It
                    ' is passed to GenerateViewTSeries.
                    blnSuccess = objMain.SetPrairieViewExecutablePath(args(2))
                    blnArgumentError = Not (blnSuccess AndAlso Not blnArgumentError)
                Else
                    objMain.SetPrairieViewExecutablePath(Nothing)
                End If
            Else
                blnArgumentError = Not objMain.SetTSeriesXML(Nothing)
                objMain.SetPrairieViewExecutablePath(Nothing)
            End If
        Else
            ' With no arguments, the form always opens instead of generating directly.
            blnArgumentError = True
        End If
        If blnArgumentError Then
            Application.Run(objMain)
        Else
            objMain.GenerateViewTSeries(blnSuccess)
        End If
    End Sub
End Module
