''' <summary>
''' Main shows the form and refreshes it while the policy is written; Refresh is its only logic.
''' </summary>
Public Class frmSetup

    ''' <summary>
    ''' No message loop runs while the policy is written, and Mono's Update paints only the form
    ''' itself, not its labels as Windows does; they are updated here too.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        For Each fv_Control As Control In Controls
            fv_Control.Update()
        Next
    End Sub

End Class
