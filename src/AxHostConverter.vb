''' <summary>
''' Turns a System.Drawing.Image into the OLE picture (IPictureDisp) that a report's OLE object
''' takes, through the protected helper of AxHost.
''' </summary>
Friend Class AxHostConverter
    Inherits System.Windows.Forms.AxHost

    Private Sub New()
        MyBase.New("")
    End Sub

    Public Shared Function ImageToPictureDisp(ByVal Image As System.Drawing.Image) As Object
        Return GetIPictureDispFromPicture(Image)
    End Function

End Class
