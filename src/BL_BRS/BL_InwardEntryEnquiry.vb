Namespace BL_BRS
    ''' <summary>Checks of the inward entry enquiry: those of the batch open/close screen.</summary>
    Public Class BL_InwardEntryEnquiry
        Inherits BL_Batch_Open_CLose
    End Class
End Namespace
