' Turns a System.Drawing image into an OLE IPictureDisp by subclassing AxHost, which makes its
' protected converter reachable.
Imports stdole
Imports System.Windows.Forms
Imports System.Drawing


Namespace Addin
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ImageAxHost
    Inherits AxHost
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Shared, so callers need no instance.
    ''' </summary>
    Public Shared Function Image_Convert(ByVal image As Image) As IPictureDisp
        Return CType(AxHost.GetIPictureDispFromPicture(image), IPictureDisp)
    End Function

End Class
End Namespace
