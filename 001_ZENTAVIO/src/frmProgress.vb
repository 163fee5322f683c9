''' <summary>
''' Shown while an import runs; basgeneral.ShowProgress sets its labels and bars while it is
''' visible, ProgressBar2 for the overall step.
''' </summary>
Public Class frmProgress

End Class
