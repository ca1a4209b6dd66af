''' <summary>
''' Declares the class frmPDF, whose body here holds no members.
''' </summary>
Public Class frmPDF

End Class
