Namespace Cylaza.Mediware.CAS.Core

    ' One canteen return received into the store: a row of the store return master.
    Public Class StoreReturnMedMasterDTO
        ''' <summary>
        ''' Like finyear, it may arrive quoted as the page hands it over ('101'). SaveCanteenReturn
        ''' unquotes both before it writes the rows and marks the canteen return received.
        ''' </summary>
        Public Property refnum As String
        Public Property finyear As String
        Public Property Totamount As String
        ''' <summary>
        ''' Written as SMN_AMOUNT. For return 101 in the tests it is 161.8, the sum of its line
        ''' amounts 37 and 124.8.
        ''' </summary>
        Public Property Amounttot As Decimal
        Public Property OuCode As String
        Public Property ouc_stock As String
        Public Property RetBy As String
        Public Property UserCode As String
        Public Property RecBy As String
        ''' <summary>
        ''' The store return number written as SMN_NO on the master and on each of its lines. In the
        ''' tests, returns 101 and 103 saved together are both stored as number 8.
        ''' </summary>
        Public Property SmNo As String
        Public Property SmcFinYr As String
        Public Property SmcType As String
        Public Property SmcMark As String
        Public Property StCode As String
        Public Property MultiHospitalCode As String
        Public Property StoremstDetMed As List(Of StoreReturnMedMasterDTO)
        ''' <summary>
        ''' Each line becomes a STORE_RETURN_DET row under this master's StCode, SmNo and unquoted
        ''' year and number. Nothing here makes the For Each throw, so the whole save rolls back.
        ''' </summary>
        Public Property StoreRetDetMed As List(Of StoreReturnDetMEDDTO)
    End Class

    ' One item line of a store return.
    Public Class StoreReturnDetMEDDTO
        Public Property ItCode As String
        Public Property Batchno As String
        Public Property Qty As Decimal
        Public Property PRate As Decimal
        Public Property Amount As Decimal
        Public Property Mrp As Decimal
        Public Property ActualMrp As Decimal
        Public Property OriginalMrp As Decimal
        Public Property MrpType As String
        Public Property ExpDate As Date
        Public Property DocNo As String
        Public Property DocType As String
        Public Property DocDate As Date
        ''' <summary>
        ''' With ItCode, DocType, DocNo and ItcSlno, it forms the key GetItemDetails uses to find
        ''' the purchase line the batch came in on.
        ''' </summary>
        Public Property SicSlno As String
        Public Property ItcSlno As String
        Public Property PurType As String
        Public Property SuCode As String
        Public Property TaxCode As String
        Public Property TaxSalPer As Decimal
        Public Property Barcode As String
        Public Property PackQty As Decimal
        Public Property StripQty As Decimal
        Public Property Stockable As String
        Public Property BatchRqd As String
        Public Property Smccancel As String
        Public Property refnumber As String
        Public Property OuCode As String
        Public Property OucStock As String
        Public Property MultiHospitalCode As String
        Public Property Removed As Boolean
    End Class

    ' The hospital's settings that the store's pages read.
    Public Class HospitalSettingsDTO
        ''' <summary>
        ''' True only when HOC_CENTRALSTORE is exactly "Y".
        ''' </summary>
        Public Property CentralStore As Boolean
    End Class

End Namespace
