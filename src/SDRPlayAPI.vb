Partial Public Class SDRPlay
#Region "delegate"
    Public Enum DataSinkType
        None
        File
        RSS
        SPS
        FITS
        SID
    End Enum
    ''' <summary>
    ''' Type of statuscallback, which the constructor's callback argument supplies.
    ''' </summary>
    Public Delegate Sub changecontroltextdelegate(ByVal text As String)

#End Region
End Class
