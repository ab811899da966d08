''' <summary>
''' The colour dialog of the ribbon's Choose buttons. clr is the chosen colour's name: "Red" for a
''' known colour, else its ARGB value as eight hex digits, which Color.FromName turns into black.
''' </summary>
Public Class ColorDialog
    Inherits System.Windows.Forms.ColorDialog

    Public ReadOnly Property clr As String
        Get
            Return Color.Name
        End Get
    End Property
End Class
