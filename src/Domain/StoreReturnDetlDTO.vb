Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' One line of a store return. SaveStoreReturn stores only ItCode, Batchno, DocType, DocNo,
    ''' ItcSlno, SicSlno, ExpDate, Qty, PRate and Amount, and it skips lines with Removed set.
    ''' </summary>
    Public Class StoreReturnDetlDTO
        Public Property ItCode As String
        Public Property ItName As String
        Public Property Batchno As String
        ''' <summary>
        ''' Added to the batch's stock on hand when the return is saved.
        ''' </summary>
        Public Property Qty As Double
        Public Property PRate As Double
        Public Property Amount As Decimal
        Public Property SuCode As String
        Public Property DocType As String
        Public Property DocNo As String
        ''' <summary>
        ''' Held as text but cast to int in SQL, so it must hold digits.
        ''' </summary>
        Public Property ItcSlno As String
        Public Property PurType As String
        Public Property MrpType As String
        Public Property Mrp As Decimal
        Public Property ActMarp As Decimal
        Public Property StripQty As Integer
        Public Property PackQty As String
        Public Property TaxCode As String
        Public Property Barcode As String
        Public Property Qoh As Decimal
        Public Property Stockable As String
        Public Property BatchRqd As String
        Public Property Saved As Boolean
        Public Property Removed As Boolean
        Public Property TaxSalPer As String
        Public Property OuCode As String
        Public Property OucStock As String
        ''' <summary>
        ''' Saved as the line's issue number si_no.
        ''' </summary>
        Public Property SicSlno As String
        Public Property MultiHospitalCode As String
        Public Property ExpDate As Date
        Public Property DocDate As Date
    End Class
End Namespace
