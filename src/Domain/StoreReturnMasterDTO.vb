Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' The header of a store return. SaveStoreReturn writes every scalar field but DoCode to
    ''' store_return_master and inserts the lines of StoreRetDetl under it.
    ''' </summary>
    Public Class StoreReturnMasterDTO
        Public Property OuCode As String
        Public Property OucType As String
        Public Property RecBy As String
        Public Property RetBy As String
        Public Property SmcMark As String
        Public Property SmcType As String
        Public Property UserCode As String
        Public Property MultiHospitalCode As String
        Public Property Amount As Decimal
        Public Property SmcFinYr As String
        Public Property SmNo As String
        Public Property DoCode As String
        ''' <summary>
        ''' Also picks which store's batches receive the returned stock.
        ''' </summary>
        Public Property StCode As String
        Public Property sEntryRemarks As String
        Public Property StoreRetDetl As List(Of StoreReturnDetlDTO)
    End Class
End Namespace
