''' <summary>
''' Declares the public class frmFilter; its body defines no fields, properties or methods.
''' </summary>
Public Class frmFilter

End Class
