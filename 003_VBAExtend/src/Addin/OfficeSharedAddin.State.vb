Namespace Addin
    Partial Public Class OfficeSharedAddin
        ''' <summary>
        ''' The connected add-in, through which VBAAddin reads the host's name.
        ''' </summary>
        Public Shared Property Instance As OfficeSharedAddin

        Private _VBAAddin As VBAAddin
    End Class
End Namespace
