''' <summary>
''' Declares the public class frmFiltersList; its body defines no fields, properties or methods.
''' </summary>
Public Class frmFiltersList

End Class
