''' <summary>
''' Turns a System.Drawing.Image into the OLE picture (IPictureDisp) that a report's OLE object
''' takes, through the protected helper of AxHost. Where that conversion is not implemented (Mono),
''' the Image itself is handed on: callers only assign it and read its Width and Height.
''' </summary>
Friend Class AxHostConverter
    Inherits System.Windows.Forms.AxHost

    Private Sub New()
        MyBase.New("")
    End Sub

    Public Shared Function ImageToPictureDisp(ByVal Image As System.Drawing.Image) As Object
        Try
            Return GetIPictureDispFromPicture(Image)
        Catch ex As NotImplementedException
            Return Image
        End Try
    End Function

End Class
