Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form

End Class
