''' <summary>
''' The form has no logic of its own; Main shows it and refreshes it while the policy is written.
''' </summary>
Public Class frmSetup

End Class
