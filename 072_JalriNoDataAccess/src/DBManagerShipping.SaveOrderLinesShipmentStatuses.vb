Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Records one shipment change in tblOrderLineShipmentStatuses, using only the first entry of
    ''' ShipmentDetailList, so an empty list fails at the first index and lands in the outer Catch.
    ''' Action selects the rule: "Proposed" writes status 0 rows and overwrites Boxes, "Confirmed"
    ''' writes status 1 rows and adds to Boxes, and "Cancelled" subtracts or deletes. Any other
    ''' Action writes nothing but still commits. Rows are keyed by OrderLineId when one is found,
    ''' otherwise by OrderNumber, Item and due day for types "S" and "P", or by Item alone for type
    ''' "O".
    ''' </summary>
    Public Function SaveOrderLinesShipmentStatuses(ShipmentChange As ShipmentChange) As ShipmentChange
        ' The connection and command exist only for this call; the Finally block closes and
        ' disposes both on every exit path, including the rethrow.
        Dim SQLConn As SqlConnection = New SqlConnection(ConnString)
        Dim SQLComm As SqlCommand = New SqlCommand()
        Dim SQLTrans As SqlTransaction      'Create new transaction variable

        ' Every INSERT below writes this literal into the Origin column. No UPDATE, DELETE or
        ' COUNT filters on Origin, so rows with the same keys but another Origin are matched as
        ' well.
        Dim Origin As String = "LE"

        Try
            ' Runs before the connection opens. The connection and transaction are local and never
            ' passed to it, so its work is outside the rollback below. If it throws, no
            ' transaction exists yet and the Catch only wraps and rethrows.
            SavePendingOrderLinesShipmentStatuses()
            SQLConn.Open()
            SQLComm.Connection = SQLConn
            ' From here on every command on SQLComm runs inside this one transaction. The lookups,
            ' the count and the write that follows are committed together at the end or rolled
            ' back together.
            SQLTrans = SQLComm.Connection.BeginTransaction

            SQLComm.Transaction = SQLTrans

            ' Stays Nothing unless both the order lookup and the line lookup below return a
            ' parseable integer. Nothing routes every action into the branches that key rows by
            ' their own OrderNumber, Item and DueUC columns instead of by OrderLineId.
            Dim OrderLineId As Integer? = Nothing
            ' Holds two different kinds of value. After a COUNT(*) it is a row count that decides
            ' between INSERT and UPDATE; after a SUM it is a box total that is adjusted and
            ' written back.
            Dim TotalBoxes As Integer
            ' When DueUC is a date, this gives month/day/four-digit year with no leading zeros.
            ' The queries below bracket the string with " 00:00" and " 23:59", so a match covers
            ' that calendar day rather than one exact time of day.
            Dim DueD = String.Format("{0:M/d/yyyy}", ShipmentChange.ShipmentDetailList(0).DueUC)

            ' Type "O" never looks up an order, so OrderId and OrderLineId stay Nothing and every
            ' "O" branch below keys rows by Item.
            If ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                'Continue do not find Order Number when orderype = "O"
            Else
                ' Finds the order by PONumber. The date filter added next narrows it to the due
                ' day, on Duedate for "P" and on DeliveryDate for "S". Any type other than "O",
                ' "P" or "S" matches on PONumber alone.
                SQLComm.CommandText = " SELECT OrderId FROM tblOrders WHERE PONumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString)

                If ShipmentChange.ShipmentDetailList(0).OrderType = "P" Then
                    SQLComm.CommandText += " AND Duedate >= '" + DueD + " 00:00' "
                    SQLComm.CommandText += " AND Duedate <= '" + DueD + " 23:59' "
                ElseIf ShipmentChange.ShipmentDetailList(0).OrderType = "S" Then
                    SQLComm.CommandText += " AND DeliveryDate >= '" + DueD + " 00:00' "
                    SQLComm.CommandText += " AND DeliveryDate <= '" + DueD + " 23:59' "
                End If
            End If

            Dim OrderId As Integer? = Nothing

            ' Turns a missing order into Nothing instead of an error. When no row matches,
            ' ExecuteScalar returns Nothing and Integer.Parse throws an argument error, which this
            ' Catch takes. A SqlException is excluded by the filter, so it reaches the outer Catch
            ' and rolls back. When several orders match, only the first row's value is read.
            Try
                If ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                    'Continue Don't get anything for orderid when orderType is "O"
                Else
                    ' The guard repeats the "O" test because no query text was built for that
                    ' type.
                    OrderId = Integer.Parse(SQLComm.ExecuteScalar())
                End If
            Catch ex As Exception When Not TypeOf ex Is SqlException
                OrderId = Nothing
            End Try

            ' The line is matched by its order and by ExternalSequenceNumber compared with the
            ' detail's Item. An empty result leaves OrderLineId as Nothing through the same
            ' filtered Catch pattern.
            If OrderId IsNot Nothing Then
                SQLComm.CommandText = " SELECT LineId FROM tblOrderLines "
                SQLComm.CommandText += " WHERE OrderId = " + OrderId.ToString()
                SQLComm.CommandText += " AND ExternalSequenceNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString)

                Try
                    OrderLineId = Integer.Parse(SQLComm.ExecuteScalar())
                Catch ex As Exception When Not TypeOf ex Is SqlException
                    OrderLineId = Nothing
                End Try
            End If

            ' Proposed rows carry ShipmentStatus 0 and no ShipmentGroup. Their Boxes value is
            ' replaced by the incoming count rather than added to it.
            If ShipmentChange.Action = "Proposed" Then
                If OrderLineId.HasValue Then
                    ' Counts rows for this line and date with no status or group filter, so an
                    ' existing confirmed row also sends this path to UPDATE instead of INSERT.
                    SQLComm.CommandText = " SELECT COUNT(*) FROM tblOrderLineShipmentStatuses WHERE OrderLineId = " + OrderLineId.ToString() + " AND Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                    TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                    If TotalBoxes = 0 Then
                        SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses (OrderLineId, ShipmentStatus, Date, Boxes, OrderType, Origin) VALUES "
                        SQLComm.CommandText += "(" + OrderLineId.ToString() + ", 0, " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                        SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ","
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"
                        SQLComm.ExecuteNonQuery()
                    Else
                        ' Overwrites Boxes on every row for this line and date, whatever its
                        ' status or group. For example, a stored 8 and an incoming 5 leave 5, not
                        ' 13.
                        SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses SET Boxes = " + ShipmentChange.ShipmentDetailList(0).Boxes.ToString()
                        SQLComm.CommandText += " WHERE OrderLineId = " + OrderLineId.ToString()
                        SQLComm.CommandText += " AND Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.ExecuteNonQuery()
                    End If
                Else
                    ' Without a line id, "S" and "P" rows are identified by the DueUC day,
                    ' OrderNumber, Item and Date stored in the row itself. An OrderType other than
                    ' "S", "P" and "O" matches no branch here, and nothing is written.
                    If ShipmentChange.ShipmentDetailList(0).OrderType = "S" Or ShipmentChange.ShipmentDetailList(0).OrderType = "P" Then
                        SQLComm.CommandText = " SELECT COUNT(*) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                        SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                        SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                        SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        If TotalBoxes = 0 Then
                            ' Stores DueUC, OrderNumber and Item on the row. These are the columns
                            ' that the COUNT above and the later UPDATE and DELETE statements
                            ' filter on, so later calls with the same key find this row.
                            SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses ( ShipmentStatus, Date, Boxes, DueUc, OrderNumber, Item, OrderType, Origin) VALUES "
                            SQLComm.CommandText += "( 0, " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                            SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).DueUC) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"
                            SQLComm.ExecuteNonQuery()
                        Else
                            SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + ShipmentChange.ShipmentDetailList(0).Boxes.ToString()
                            SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                            SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                            SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                            SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            SQLComm.ExecuteNonQuery()
                        End If
                    ElseIf ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                        ' "O" rows are keyed only by Item and Date, and this count is limited to
                        ' status 0. A confirmed "O" row for the same item and date therefore does
                        ' not stop a proposed one from being inserted.
                        SQLComm.CommandText = " SELECT COUNT(*) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                        SQLComm.CommandText += " AND Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 0"

                        ' A non-zero count means at least one proposed "O" row exists; the UPDATE
                        ' then overwrites Boxes on all of them.
                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        If TotalBoxes = 0 Then
                            SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses ( ShipmentStatus, Date, Boxes, Item, OrderType, Origin) VALUES "
                            SQLComm.CommandText += "( 0, " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                            SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ", "
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"

                            SQLComm.ExecuteNonQuery()
                        Else
                            SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + ShipmentChange.ShipmentDetailList(0).Boxes.ToString()
                            SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " AND Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                            SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 0"

                            SQLComm.ExecuteNonQuery()
                        End If
                    End If
                End If
            ElseIf ShipmentChange.Action = "Confirmed" Then
                ' Confirmed rows are kept per ShipmentGroup, so one line and date can hold a
                ' separate status 1 row for each group. The count has no status filter, so any row
                ' with this line, date and group counts.
                If OrderLineId.HasValue Then
                    SQLComm.CommandText = " Select COUNT(*) FROM tblOrderLineShipmentStatuses WHERE OrderLineId = " + OrderLineId.ToString() + " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                    SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)

                    TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                    If TotalBoxes = 0 Then
                        ' New confirmed rows get status 1 and record the group, which later
                        ' Confirmed and Cancelled calls with the same group use to find them.
                        SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses (OrderLineId, ShipmentStatus, Date, Boxes, ShipmentGroup, OrderType, Origin) VALUES "
                        SQLComm.CommandText += "(" + OrderLineId.ToString() + ", 1, "
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                        SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ", "
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup) + ","
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                        SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"

                        SQLComm.ExecuteNonQuery()
                    Else
                        ' Adds the incoming boxes to what is already stored. The SUM of the
                        ' matching rows, with ISNULL giving 0 for a null sum, plus the detail's
                        ' Boxes is written back. For example, a stored 10 and an incoming 4 give
                        ' 14.
                        SQLComm.CommandText = " Select ISNULL(SUM(Boxes),0) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE OrderLineId = " + OrderLineId.ToString()
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)

                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        TotalBoxes += ShipmentChange.ShipmentDetailList(0).Boxes

                        ' The new total goes to every row that matched the SUM, so when more than
                        ' one row matches, each row receives the same combined figure.
                        SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + TotalBoxes.ToString()
                        SQLComm.CommandText += " WHERE OrderLineId = " + OrderLineId.ToString()
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)

                        SQLComm.ExecuteNonQuery()
                    End If
                Else
                    ' Uses the same accumulation as the OrderLineId path above, but rows are found
                    ' by DueUC day, OrderNumber, Item, ShipmentGroup and Date.
                    If ShipmentChange.ShipmentDetailList(0).OrderType = "S" Or ShipmentChange.ShipmentDetailList(0).OrderType = "P" Then
                        SQLComm.CommandText = " Select COUNT(*) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                        SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                        SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                        SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                        SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                        ' A zero count means no row exists for this key and group, so a new status
                        ' 1 row is inserted carrying every key column used in the filters.
                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        If TotalBoxes = 0 Then
                            SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses ( ShipmentStatus, Date, Boxes, DueUc, OrderNumber, Item, ShipmentGroup, OrderType, Origin) VALUES "
                            SQLComm.CommandText += "( 1, " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                            SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).DueUC) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"

                            SQLComm.ExecuteNonQuery()
                        Else
                            ' Reads the current total first and then writes total plus incoming,
                            ' so the addition is done here and not in SQL. A stored 6 and an
                            ' incoming 3 become 9.
                            SQLComm.CommandText = " Select ISNULL(SUM(Boxes),0) FROM tblOrderLineShipmentStatuses "
                            SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                            SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                            SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                            SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                            TotalBoxes += ShipmentChange.ShipmentDetailList(0).Boxes

                            SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + TotalBoxes.ToString()
                            SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                            SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                            SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                            SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            SQLComm.ExecuteNonQuery()
                        End If
                    ElseIf ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                        SQLComm.CommandText = " Select COUNT(*) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                        SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 1"

                        ' Only confirmed "O" rows of this group and date are counted. A proposed
                        ' "O" row for the same item does not prevent an insert.
                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        If TotalBoxes = 0 Then
                            SQLComm.CommandText = " INSERT INTO tblOrderLineShipmentStatuses ( ShipmentStatus, Date, Boxes, Item, OrderType, ShipmentGroup, Origin) VALUES "
                            SQLComm.CommandText += "( 1, " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption) + ", "
                            SQLComm.CommandText += ShipmentChange.ShipmentDetailList(0).Boxes.ToString() + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderType) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup) + ","
                            SQLComm.CommandText += JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(Origin) + ")"

                            SQLComm.ExecuteNonQuery()
                        Else
                            ' Unlike the other Confirmed updates, the addition happens inside the
                            ' UPDATE, so each matching row gains the incoming count on its own.
                            ' With a single row the result is the same: 7 stored plus 2 gives 9.
                            SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = Boxes + " + ShipmentChange.ShipmentDetailList(0).Boxes.ToString()
                            SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                            SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 1"

                            SQLComm.ExecuteNonQuery()
                        End If
                    End If
                End If
            ElseIf ShipmentChange.Action = "Cancelled" Then
                ' Cancelled with a ShipmentGroup removes boxes from that group only. With an empty
                ' group, every row for the key and date is deleted regardless of group. In Visual
                ' Basic a Nothing string compares equal to "", so a Nothing group takes the
                ' no-group path too.
                If OrderLineId.HasValue Then
                    If ShipmentChange.ShipmentGroup <> "" Then
                        SQLComm.CommandText = " Select ISNULL(SUM(Boxes),0) FROM tblOrderLineShipmentStatuses "
                        SQLComm.CommandText += " WHERE OrderLineId = " + OrderLineId.ToString()
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                        SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)

                        TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                        ' When the cancelled count equals the stored total, or nothing is stored,
                        ' the rows are deleted outright instead of being set to zero. Otherwise
                        ' the remainder is written back: 12 stored and 5 cancelled leaves 7.
                        If TotalBoxes = ShipmentChange.ShipmentDetailList(0).Boxes Or TotalBoxes = 0 Then
                            SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses WHERE OrderLineId = " + OrderLineId.ToString()
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            If ShipmentChange.ShipmentGroup <> "" Then
                                SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            End If

                            SQLComm.ExecuteNonQuery()
                        Else
                            TotalBoxes -= ShipmentChange.ShipmentDetailList(0).Boxes

                            SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + TotalBoxes.ToString()
                            SQLComm.CommandText += " WHERE OrderLineId = " + OrderLineId.ToString()
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)

                            SQLComm.ExecuteNonQuery()
                        End If
                    Else
                        ' Without a group, the line's rows for this date are deleted whatever
                        ' their group or status, so proposed and confirmed rows both go.
                        SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses WHERE OrderLineId = " + OrderLineId.ToString()
                        SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                        If ShipmentChange.ShipmentGroup <> "" Then
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                        End If

                        SQLComm.ExecuteNonQuery()
                    End If
                Else
                    ' No line id: the same subtract-or-delete rule as above applies, keyed by
                    ' DueUC day, OrderNumber and Item for "S" and "P", or by Item for "O".
                    If ShipmentChange.ShipmentGroup <> "" Then
                        If ShipmentChange.ShipmentDetailList(0).OrderType = "S" Or ShipmentChange.ShipmentDetailList(0).OrderType = "P" Then
                            SQLComm.CommandText = " Select ISNULL(SUM(Boxes),0) FROM tblOrderLineShipmentStatuses "
                            SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                            SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                            SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                            SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                            ' The equal-or-zero test decides between removing the group's rows for
                            ' this key and writing back the reduced total.
                            If TotalBoxes = ShipmentChange.ShipmentDetailList(0).Boxes Or TotalBoxes = 0 Then
                                SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses "
                                SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                                SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                                SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                                SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                                SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                                SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                                SQLComm.ExecuteNonQuery()
                            Else
                                ' For example, a stored 10 and a cancelled 4 write 6 to every row
                                ' that matched the SUM.
                                TotalBoxes -= ShipmentChange.ShipmentDetailList(0).Boxes

                                SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + TotalBoxes.ToString()
                                SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                                SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                                SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                                SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                                SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                                SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                                SQLComm.ExecuteNonQuery()
                            End If
                        ElseIf ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                            ' For "O", the sum and the later write are limited to confirmed rows
                            ' (status 1) of this group and date. Proposed "O" rows for the item
                            ' are left alone by a grouped cancel.
                            SQLComm.CommandText = " Select ISNULL(SUM(Boxes),0) FROM tblOrderLineShipmentStatuses "
                            SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                            SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 1"

                            TotalBoxes = Integer.Parse(SQLComm.ExecuteScalar())
                            If TotalBoxes = ShipmentChange.ShipmentDetailList(0).Boxes Or TotalBoxes = 0 Then
                                SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses "
                                SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                                SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                                SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                                SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 1"

                                SQLComm.ExecuteNonQuery()
                            Else
                                TotalBoxes -= ShipmentChange.ShipmentDetailList(0).Boxes

                                SQLComm.CommandText = " UPDATE tblOrderLineShipmentStatuses Set Boxes = " + TotalBoxes.ToString()
                                SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                                SQLComm.CommandText += " And ShipmentGroup = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentGroup)
                                SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                                SQLComm.CommandText += " AND OrderType = 'O' AND ShipmentStatus = 1"

                                SQLComm.ExecuteNonQuery()
                            End If
                        End If
                    Else
                        ' With no group and no line id, every row for the key and date is deleted
                        ' with no group or status filter.
                        If ShipmentChange.ShipmentDetailList(0).OrderType = "S" Or ShipmentChange.ShipmentDetailList(0).OrderType = "P" Then
                            SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses "
                            SQLComm.CommandText += " WHERE DueUc >= '" + DueD + " 00:00' "
                            SQLComm.CommandText += " AND DueUC <= '" + DueD + " 23:59' "
                            SQLComm.CommandText += " And OrderNumber = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).OrderNumber.ToString())
                            SQLComm.CommandText += " And Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)

                            SQLComm.ExecuteNonQuery()
                        ElseIf ShipmentChange.ShipmentDetailList(0).OrderType = "O" Then
                            SQLComm.CommandText = " DELETE FROM tblOrderLineShipmentStatuses "
                            SQLComm.CommandText += " WHERE Item = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.ShipmentDetailList(0).Item.ToString())
                            SQLComm.CommandText += " And Date = " + JalriNo.Common.DataAccess.DBManagerCommon.FormatSQLString(ShipmentChange.DateOption)
                            ' This removes both proposed and confirmed "O" rows for the item and
                            ' date, in any group.
                            SQLComm.CommandText += " AND OrderType = 'O' "

                            SQLComm.ExecuteNonQuery()
                        End If
                    End If
                End If
            End If

            ' Reached only when every statement above succeeded. It also commits when no branch
            ' matched and nothing was written.
            SQLComm.Transaction.Commit()

        Catch ex As Exception
            ' The Try also covers the work done before BeginTransaction, so the Transaction
            ' property is checked first. The error is rethrown as a plain Exception whose message
            ' is the original's full text, so callers cannot catch it by its original type, such
            ' as SqlException.
            If SQLComm.Transaction IsNot Nothing Then SQLComm.Transaction.Rollback() ' Rollback all actions in case an error occurs, to prevent mismatch.
            Throw New Exception(ex.ToString())
        Finally
            ' Runs after a commit and after the rethrow alike, so the connection is never left
            ' open by this method.
            SQLConn.Close()
            SQLConn.Dispose()
            SQLComm.Dispose()
        End Try

        ' Returns the same object it was given. No property of ShipmentChange is changed in this
        ' method.
        Return ShipmentChange
    End Function
End Class
