' Status codes that SQLModule writes into Krak_Status as their integers, 0 to 4.
Namespace WebPostTest
Public Module Module1
    Public Enum FejlType
        FejlVedUpload
        UploadSuccess
        FejlVedOpdatering
        OpdateretSuccess
        SletHusFailed
    End Enum

End Module
End Namespace
