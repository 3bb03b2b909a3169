Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain

    ' The pharmacy store's data: canteen returns waiting to be received, their items, and the store returns that receive them.
    Public Class PharmacyStoreBLL

        Public Function GetCanteenOutletCode() As DataTable
            Return Query("SELECT HOC_CANTEENISSUEOUTLET FROM HOSPITAL_SETTINGS WHERE IFNULL(HOC_CANTEENISSUEOUTLET, '') <> ''")
        End Function

        Public Function GetInventorySettingsForHospital() As DataTable
            Return Query("SELECT HON_INVENTORYDECIMAL, HON_AMOUNTDECIMAL FROM HOSPITAL_SETTINGS")
        End Function

        Public Function GetOutletstock(ByVal outletCode As String) As String
            Return Scalar("SELECT OUC_STOCK FROM OUTLET WHERE OU_CODE = @p0", outletCode)
        End Function

        ' The number the store counter's next store return takes.
        Public Function GetStoreRetNumber(ByVal storeCounter As String) As String
            Return Scalar("SELECT IFNULL(MAX(SMN_NO), 0) + 1 FROM STORE_RETURN_MST WHERE ST_CODE = @p0", storeCounter)
        End Function

        ' The canteen returns waiting to be received; given an item code, only those that hold that item.
        Public Function GetStoreReturn_mediware(ByVal itemCode As String) As DataTable
            Return Query("SELECT INVCFIN_YEAR, INVNREF_NO, INVDREF_DATE, CRETURN_BY, INVNVALUE FROM CANTEEN_RETURN r WHERE INVCRECEIVED = 'N'" +
                         " AND (@p0 = '' OR EXISTS (SELECT 1 FROM CANTEEN_RETURN_DET d WHERE d.INVCFIN_YEAR = r.INVCFIN_YEAR" +
                         " AND d.INVNREF_NO = r.INVNREF_NO AND d.CMEDI_ITEMCODE = @p0)) ORDER BY INVDREF_DATE, INVNREF_NO", itemCode)
        End Function

        ' The item lines of the returns of the given financial years and numbers, each list quoted: 'a','b'.
        Public Function GetStockReturnDetails(ByVal finYears As String, ByVal refNos As String) As DataTable
            Dim years() As String = UnquoteList(finYears), refs() As String = UnquoteList(refNos)
            Return Query("SELECT INVCFIN_YEAR, INVNREF_NO, CMEDI_ITEMCODE, CBATCH_NO, EXPIRY_DATE, INVNQTY FROM CANTEEN_RETURN_DET" +
                         " WHERE INVCFIN_YEAR IN (" + Params(0, years.Length) + ") AND INVNREF_NO IN (" + Params(years.Length, refs.Length) + ")" +
                         " ORDER BY INVNREF_NO, rowid", years.Concat(refs).ToArray())
        End Function

        ' The item with the purchase line it came in on, found by the four keys of the return line's batch; Nothing when there is none.
        Public Function GetItemDetails(ByVal itemCode As String, ByVal sicSlNo As String, ByVal docType As String, ByVal docNo As String, ByVal itcSlNo As String) As DataTable
            Dim dt As DataTable = Query("SELECT i.ITC_DESC, i.ITC_PURTYPE, i.ITC_MRPTYPE, i.TX_CODE, c.MCC_DESC, c.MCC_STOCKABLE, c.MCC_BATCHRQD," +
                " s.SU_CODE, s.SUC_NAME, t.TXN_SALPER, p.ITN_PRATE, p.ITN_MRP, p.ITN_ORIGINALMRP, p.ITD_DOCDT, p.ITN_PACK, p.ITN_STRIP," +
                " p.ITC_SLNO, p.PDN_BARCODE, p.SIC_CANCEL FROM PURCHASE_LINE p JOIN ITEM i ON i.ITC_CODE = p.ITC_CODE" +
                " LEFT JOIN CATEGORY c ON c.MCC_CODE = i.MCC_CODE LEFT JOIN SUPPLIER s ON s.SU_CODE = p.SU_CODE LEFT JOIN TAX t ON t.TX_CODE = i.TX_CODE" +
                " WHERE p.ITC_CODE = @p0 AND p.SIC_SLNO = @p1 AND p.ITC_DOCTYPE = @p2 AND p.ITC_DOCNO = @p3 AND p.ITC_SLNO = @p4",
                itemCode, sicSlNo, docType, docNo, itcSlNo)
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ' Receives the canteen returns into the store in one transaction: each one's store return master and item lines,
        ' and the canteen return marked received. False, with nothing written, when any of it fails.
        Public Function SaveCanteenReturn(ByVal returns As List(Of StoreReturnMedMasterDTO), ByVal returnType As String) As Boolean
            Using con As SqliteConnection = Open(), tx As SqliteTransaction = con.BeginTransaction()
                Try
                    For Each mst As StoreReturnMedMasterDTO In returns
                        Dim finYear As String = Unquote(mst.finyear), refNo As String = Unquote(mst.refnum)
                        Insert(con, tx, "STORE_RETURN_MST", "ST_CODE, SMN_NO, SMC_FINYEAR, SMC_TYPE, INVCFIN_YEAR, INVNREF_NO, OU_CODE, OUC_STOCK," +
                               " SMC_RETBY, SMC_USER, SMC_RECBY, HO_CODE, SMC_MARK, SMN_AMOUNT", mst.StCode, mst.SmNo, mst.SmcFinYr, returnType,
                               finYear, refNo, mst.OuCode, mst.ouc_stock, mst.RetBy, mst.UserCode, mst.RecBy, mst.MultiHospitalCode, mst.SmcMark, mst.Amounttot)
                        For Each det As StoreReturnDetMEDDTO In mst.StoreRetDetMed
                            Insert(con, tx, "STORE_RETURN_DET", "ST_CODE, SMN_NO, INVCFIN_YEAR, INVNREF_NO, ITC_CODE, BATCH_NO, QTY, PRATE, AMOUNT, MRP," +
                                   " ACTUAL_MRP, ORIGINAL_MRP, MRP_TYPE, EXPIRY_DATE, DOC_TYPE, DOC_NO, DOC_DATE, SIC_SLNO, ITC_SLNO, PUR_TYPE, SU_CODE," +
                                   " TX_CODE, TXN_SALPER, BARCODE, PACK_QTY, STRIP_QTY, STOCKABLE, BATCH_RQD, SIC_CANCEL", mst.StCode, mst.SmNo, finYear, refNo,
                                   det.ItCode, det.Batchno, det.Qty, det.PRate, det.Amount, det.Mrp, det.ActualMrp, det.OriginalMrp, det.MrpType, det.ExpDate,
                                   det.DocType, det.DocNo, det.DocDate, det.SicSlno, det.ItcSlno, det.PurType, det.SuCode, det.TaxCode, det.TaxSalPer,
                                   det.Barcode, det.PackQty, det.StripQty, det.Stockable, det.BatchRqd, det.Smccancel)
                        Next
                        Command(con, tx, "UPDATE CANTEEN_RETURN SET INVCRECEIVED = 'Y' WHERE INVCFIN_YEAR = @p0 AND INVNREF_NO = @p1", {finYear, refNo}).ExecuteNonQuery()
                    Next
                    tx.Commit()
                    Return True
                Catch ex As Exception
                    tx.Rollback()
                    Call New GenFunction().AddToLogFile("Method : SaveCanteenReturn , Exception: " + ex.Message, ex)
                    Return False
                End Try
            End Using
        End Function

    End Class

End Namespace
