Imports Cylaza.Mediware.CAS.Domain
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    Public Class PharmacyStoreBLL
        Public Function GetInventorySettingsForHospital() As DataTable
            Return DataAccess.GetDataTable("SELECT hon_decimal, hon_inventorydecimal FROM hospital_settings")
        End Function

        Public Function GetStoreParams(ByVal StoreCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT psn_grnqtydecimal FROM store WHERE st_code = @p0", StoreCode)
        End Function

        ''' <summary>The number that the store's next return takes.</summary>
        Public Function GetStoreRetNumber(ByVal StoreCode As String) As String
            ' The number is the count of the store's existing returns plus one, padded with zeros
            ' to six digits: with 41 returns for st_code the result is "SR000042". COUNT always
            ' yields one row, so Rows(0) exists even for a store with none, which gets "SR000001".
            Return CStr(DataAccess.GetDataTable("SELECT 'SR' || LPAD((COUNT(*) + 1)::text, 6, '0') FROM store_return_master WHERE st_code = @p0", StoreCode).Rows(0)(0))
        End Function

        ''' <summary>"Y" when the clinic works with several clinics, else "N".</summary>
        Public Function GetMultiHostpitalCheck(ByVal HospitalCode As String) As String
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT mh_multi FROM multi_hospital WHERE mh_code = @p0", HospitalCode)
            ' A clinic code with no multi_hospital row counts as "N".
            Return If(dt.Rows.Count > 0, CStr(dt.Rows(0)("mh_multi")), "N")
        End Function

        ''' <summary>The batches issued to the outlet in the last Period years, months or days (PeriodType Y, M or D); only ItemCode's when it is given.</summary>
        Public Function getItemIssue(ByVal OutletCode As String, ByVal ItemCode As String, ByVal PeriodType As String, ByVal Period As Integer) As DataTable
            ' Since starts at midnight today and is moved back by Period units. Any PeriodType but
            ' Y or M counts days, so "D" with 30 keeps issues dated on or after 30 days ago, and
            ' Period 0 keeps only today's.
            Dim Since As Date = Date.Today
            Select Case PeriodType
                Case "Y" : Since = Since.AddYears(-Period)
                Case "M" : Since = Since.AddMonths(-Period)
                Case Else : Since = Since.AddDays(-Period)
            End Select
            ' Issues are joined to their batch on store, document type, number and serial, then to
            ' item and category. Rows are numbered newest first, with ties broken by issue number,
            ' so lblslno 1 is the latest issue. An empty or Nothing ItemCode makes @p1 '' and
            ' turns the item filter off.
            Return DataAccess.GetDataTable("SELECT ROW_NUMBER() OVER (ORDER BY s.sid_date DESC, s.si_no) AS lblslno, s.si_no, s.sid_date, s.sin_qty, b.it_code, i.itc_desc AS meddesc," &
                " b.itc_batchno, b.itd_expdate, b.itn_mrp, c.mcc_batchrqd, b.itc_doctype, b.itc_docno, b.itc_slno, b.su_code, b.itd_docdt, b.itn_prate," &
                " b.itc_purtype, b.itc_mrptype, b.itn_strip, b.itn_pack, b.tx_code, b.pdn_barcode, b.cssd" &
                " FROM store_issue s JOIN item_batch b USING (st_code, itc_doctype, itc_docno, itc_slno) JOIN item i ON i.it_code = b.it_code JOIN item_category c ON c.mc_code = i.mc_code" &
                " WHERE s.ou_code = @p0 AND (@p1 = '' OR b.it_code = @p1) AND s.sid_date >= @p2 ORDER BY lblslno", OutletCode, If(ItemCode, ""), Since)
        End Function

        ''' <summary>Saves the return in one transaction: its master row, a detail row for each item not removed, and the returned quantity back into the store's stock of its batch. Returned by, received by and remarks come with each apostrophe doubled, as for an SQL literal, and are stored as typed. True when saved, else the error's message.</summary>
        Public Function SaveStoreReturn(ByVal Master As StoreReturnMasterDTO, ByVal Mode As String) As Object
            ' The master insert, every detail insert and every stock update share Transaction, so
            ' they commit or roll back together. The connection and the transaction are disposed
            ' on every exit path.
            Using Connection As NpgsqlConnection = DataAccess.OpenConnection(), Transaction As NpgsqlTransaction = Connection.BeginTransaction()
                Try
                    ' RETURNING hands back the new master's generated smc_slno; ExecuteScalar
                    ' returns it and each detail row uses it as its link to the master.
                    Dim SlNo As Object = DataAccess.NewCommand(Connection, Transaction, "INSERT INTO store_return_master (sm_no, st_code, ou_code, smc_mhcode, smc_ouctype, smc_returby, smc_recvdby," &
                        " smn_amount, smc_entremarks, smc_type, smc_mark, smc_user, smc_finyr) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12) RETURNING smc_slno",
                        Master.SmNo, Master.StCode, Master.OuCode, Master.MultiHospitalCode, Master.OucType, Master.RetBy?.Replace("''", "'"), Master.RecBy?.Replace("''", "'"), Master.Amount, Master.sEntryRemarks?.Replace("''", "'"),
                        Master.SmcType, Master.SmcMark, Master.UserCode, Master.SmcFinYr).ExecuteScalar()
                    ' Rows marked Removed are neither stored nor added back to stock. A Nothing
                    ' StoreRetDetl throws here and ends in the Catch, which rolls back the master
                    ' row.
                    For Each Detl As StoreReturnDetlDTO In Master.StoreRetDetl.FindAll(Function(Item) Not Item.Removed)
                        DataAccess.NewCommand(Connection, Transaction, "INSERT INTO store_return_detl (smc_slno, it_code, itc_batchno, itc_doctype, itc_docno, itc_slno, si_no, itd_expdate, srn_qty, srn_rate, srn_amount)" &
                            " VALUES (@p0, @p1, @p2, @p3, @p4, @p5::int, @p6, @p7, @p8, @p9, @p10)",
                            SlNo, Detl.ItCode, Detl.Batchno, Detl.DocType, Detl.DocNo, Detl.ItcSlno, Detl.SicSlno, Detl.ExpDate, Detl.Qty, Detl.PRate, Detl.Amount).ExecuteNonQuery()
                        ' Adds the returned quantity to the batch's quantity on hand: returning 3
                        ' of a batch holding 10 leaves 13. The batch is found by the master's
                        ' store plus the detail's document type, number and serial, cast to int as
                        ' in the detail insert.
                        DataAccess.NewCommand(Connection, Transaction, "UPDATE item_batch SET itn_qoh = itn_qoh + @p0 WHERE st_code = @p1 AND itc_doctype = @p2 AND itc_docno = @p3 AND itc_slno = @p4::int",
                            Detl.Qty, Master.StCode, Detl.DocType, Detl.DocNo, Detl.ItcSlno).ExecuteNonQuery()
                    Next
                    Transaction.Commit()
                    Return True
                Catch ex As Exception
                    ' Any failure, such as a detail row the database rejects, undoes the master
                    ' row and the earlier updates. The caller then gets the message as a String
                    ' instead of True, so it must check the result's type.
                    Transaction.Rollback()
                    Return ex.Message
                End Try
            End Using
        End Function

        Public Function GetStoreReturnMaster(ByVal StoreCode As String, ByVal SlNo As String) As DataTable
            ' SlNo arrives as text and is compared with smc_slno cast to text. The inner joins
            ' drop a return whose outlet or clinic row is missing, which gives an empty table.
            Return DataAccess.GetDataTable("SELECT m.sm_no, m.smd_date, o.ouc_desc, m.smc_returby, m.smc_recvdby, m.smn_amount, m.smc_entremarks, m.ou_code, h.mh_name AS mhc_desc, m.smc_mhcode, o.ouc_stock" &
                " FROM store_return_master m JOIN outlet o ON o.ou_code = m.ou_code JOIN multi_hospital h ON h.mh_code = m.smc_mhcode WHERE m.st_code = @p0 AND m.smc_slno::text = @p1", StoreCode, SlNo)
        End Function

        Public Function GetStoreReturnDetailsForCancel(ByVal StoreCode As String, ByVal SlNo As String) As DataTable
            ' Lines come in item-name order, and the store check on the master keeps another
            ' store's return from showing.
            Return DataAccess.GetDataTable("SELECT i.itc_desc, d.itc_batchno, d.itd_expdate, d.srn_qty, d.srn_rate, d.srn_amount FROM store_return_detl d JOIN store_return_master m ON m.smc_slno = d.smc_slno" &
                " JOIN item i ON i.it_code = d.it_code WHERE m.st_code = @p0 AND m.smc_slno::text = @p1 ORDER BY i.itc_desc", StoreCode, SlNo)
        End Function
    End Class
End Namespace
