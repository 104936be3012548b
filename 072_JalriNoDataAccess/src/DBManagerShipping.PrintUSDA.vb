' Builds USDA box labels for shipment lines by filling a label template's placeholders from each
' row, the general settings and helper lookups. PrintUSDA sends the labels to a printer and
' PrintUSDAText returns the label text instead. Both label methods walk the rows and emit one
' label per box, with two passes for box code E. They number boxes by a consecutive that is
' decimal or base 36, as the Base setting says, and can keep only labels whose consecutive falls
' in a requested range. Kept labels are joined into batches that close at multiples of 60 counted
' boxes, plus a final partial batch. GetRack, GetUSDACode and the two base conversions supply
' derived fields, and the conversions also compare consecutives in base-36 mode.
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports GalviNorAzure.CrossCutting

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Returns True only when at least one batch was built and PrintLabels accepted every batch. A
    ''' missing or empty table, a row lacking a required field, or a range that excludes every label
    ''' gives False; Return Nothing in a Boolean function yields False.
    ''' </summary>
    Public Function PrintUSDA(ByVal dtOrderShipmentLinesSerialNumbers As DataTable, ByVal CompanyCode As String, ByVal PrintName As String, ByVal ConsecutiveFrom As String, ByVal ConsecutiveTo As String, ByVal Rack As Integer, ByVal CompanyName As String) As Boolean
        Dim LabelZPLUSDA As String
        Dim SerialNumberFrom As Integer = 0
        Dim SerialNumberTo As Integer = 0
        Dim VendorCodeCharacterFour As String = ""
        Dim VendorCodeRigthCharacterFour As String = ""
        Dim ProductCode As String = ""
        Dim Consecutive As String = ""
        Dim SerialBox As Integer = 0
        Dim ConsecutivePOS As String = ""
        Dim CharInsert As Char
        Dim USDACode As String = ""
        Dim BoxesShipment As Integer = 0
        Dim DecimalBoxesShipment As Decimal
        Dim SerialNumberItemFrom As Integer = 1
        Dim SerialNumberItemTo As Integer
        Dim FinalCustomerCodeRigthTwo As String
        Dim BusinessId As String = CompanyCode
        Dim Prefix As String = ""
        Dim StringBase As Integer
        Dim dm As New DBManagerSettings(ConnString)
        ' The general settings row supplies Prefix, Base and CompanyTypeId and is read once per
        ' call.
        Dim General As DataRow = dm.GetGeneralSettings
        Dim bulkCommand As String = Nothing
        Dim cantitems As Integer = 0
        ' Each entry is one batch of concatenated label text, passed to PrintLabels in a single
        ' call.
        Dim lista As New List(Of String)
        Dim CompanyTypeId As String = General("CompanyTypeId").ToString.Trim

        ' A bound of "0" means no bound. The range filter applies only when both bounds are
        ' non-empty, so a single bound filters nothing.
        If ConsecutiveFrom = "0" Then ConsecutiveFrom = ""
        If ConsecutiveTo = "0" Then ConsecutiveTo = ""
        '2.1 Leemos el prefijo
        Prefix = General("Prefix")
        ' Bounds arrive with the settings prefix, which is cut off by length alone: with Prefix
        ' "A", "A00010" becomes "00010". A bound shorter than the prefix makes Substring throw,
        ' and this runs before the table is checked.
        If ConsecutiveFrom <> "" Then
            ConsecutiveFrom = ConsecutiveFrom.Substring(Prefix.Length)
        End If
        If ConsecutiveTo <> "" Then
            ConsecutiveTo = ConsecutiveTo.Substring(Prefix.Length)
        End If

        If dtOrderShipmentLinesSerialNumbers Is Nothing Then Return Nothing
        If dtOrderShipmentLinesSerialNumbers.Rows.Count <= 0 Then Return Nothing

        Dim labelZPLUSDATemplate As String = GetLabelTemplate(1, 1)

        For Each drOrder As DataRow In dtOrderShipmentLinesSerialNumbers.Rows
            Dim LabelCopies As Integer = 1
            ' BoxCode "E", in any case after trimming, runs the whole row twice, so each of its
            ' boxes gets two labels. Each pass restarts serial numbers and the consecutive from
            ' the row's own values.
            If Not drOrder.IsNull("BoxCode") AndAlso drOrder("BoxCode").ToString.Trim.ToUpper = "E" Then LabelCopies = 2

            For i As Integer = 1 To LabelCopies
                ' A line break separates a new row pass from earlier text in the same batch;
                ' labels within one pass are joined with nothing between them.
                If bulkCommand <> "" Then
                    bulkCommand = bulkCommand & vbCrLf
                End If

                SerialNumberItemTo = 0

                ' A row missing any of these fields aborts the whole call with False before
                ' anything reaches the printer, including labels already built from earlier rows.
                If drOrder.IsNull("AirwaybillArrivalOrder") Then
                    PrintUSDA = False
                    Exit Function
                End If
                If drOrder.IsNull("MasterAWBNumber") Then
                    PrintUSDA = False
                    Exit Function
                End If
                If drOrder.IsNull("HomeAWBNumber") Then
                    PrintUSDA = False
                    Exit Function
                End If
                If drOrder.IsNull("SerialNumber") Then
                    PrintUSDA = False
                    Exit Function
                End If
                If drOrder.IsNull("Consecutive") Then
                    PrintUSDA = False
                    Exit Function
                End If

                SerialNumberFrom = drOrder("SerialNumber")
                ' Example: SerialNumber 12 and FullBoxesShipment 3 give 14, printed as
                ' "0012/0014". The two clamps keep the upper end no lower than the start and no
                ' lower than 1.
                SerialNumberTo = SerialNumberFrom + (CType(drOrder("FullBoxesShipment"), Integer) - 1)
                If SerialNumberTo < SerialNumberFrom Then SerialNumberTo = SerialNumberFrom
                If SerialNumberTo < 1 Then SerialNumberTo = 1
                Consecutive = drOrder("Consecutive").ToString.Trim
                Prefix = General("Prefix")
                ' The stored consecutive also carries the prefix; stripping it by length leaves
                ' the bare number, so "A00012" becomes "00012" with Prefix "A".
                Consecutive = Consecutive.Substring(Prefix.Length)
                ' A Base of 10 treats consecutives as decimal integers; any other value treats
                ' them as base 36.
                StringBase = General("Base")

                ' GetUSDACode runs its database queries once per row pass, not once per box.
                USDACode = GetUSDACode(drOrder("RecipeId").ToString.Trim)
                BoxesShipment = drOrder("BoxesShipment")

                ' This is the number of boxes per full box: BoxesShipment 6 with FullBoxesShipment
                ' 3 gives 2. A FullBoxesShipment of 0 makes this Decimal division throw.
                DecimalBoxesShipment = CDec(drOrder("BoxesShipment")) / CDec(drOrder("FullBoxesShipment"))
                SerialNumberItemFrom = 1
                For f As Integer = 1 To BoxesShipment

                    ' Each box starts from a fresh copy of the template. String.Replace returns
                    ' new strings, so the template itself never changes between boxes.
                    LabelZPLUSDA = labelZPLUSDATemplate
                    ' Counts every box across all rows and passes, including boxes the range
                    ' filter later drops; this count drives the 60-box batching.
                    cantitems = cantitems + 1
                    If SerialNumberItemTo > 0 Then
                        SerialBox = SerialBox + 1
                        If StringBase <> 10 Then
                            Consecutive = ConvertBase10ToBase36(SerialBox)
                        Else
                            Consecutive = CType(Consecutive, Integer) + 1
                        End If
                    End If

                    ' SerialBox holds the consecutive's decimal value for <SerialBoxDecimal>:
                    ' base-36 "00A1" gives 361 and base-10 "00012" gives 12.
                    If StringBase <> 10 Then
                        SerialBox = ConvertBase36ToBase10(Consecutive.ToString)
                    Else
                        SerialBox = Consecutive
                    End If

                    ' A one-character prefix pads to 5 digits ("12" becomes "00012"); any other
                    ' prefix length pads to 4 ("0012"). Longer consecutives are left unchanged.
                    If Prefix.Length <> 1 Then
                        If Consecutive.Trim.Length < 4 Then
                            Consecutive = StrDup(4 - Consecutive.Length, "0") & Consecutive.Trim
                        End If
                    Else
                        If Consecutive.Trim.Length < 5 Then
                            Consecutive = StrDup(5 - Consecutive.Length, "0") & Consecutive.Trim
                        End If
                    End If
                    ' Left takes at most 4 characters, so a shorter vendor code is used whole for
                    ' <FlowerColor>.
                    VendorCodeCharacterFour = Left(drOrder("VendorCode"), 4)
                    If drOrder("VendorCode").ToString.Length > 4 Then
                        VendorCodeRigthCharacterFour = Right(drOrder("VendorCode"), drOrder("VendorCode").ToString.Length - 5)
                    Else
                        VendorCodeRigthCharacterFour = ""
                    End If
                    ' Holds the first two characters of the final customer code. A DBNull value
                    ' becomes "" through ToString.
                    FinalCustomerCodeRigthTwo = Left(drOrder("FinalCustomerCode").ToString.Trim, 2)

                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FarmCode>", BusinessId.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FarmName>", CompanyName.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<ProductCode>", USDACode)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FlowerColor>", VendorCodeCharacterFour.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CCOD>", drOrder("CCOD").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CustomerCode>", drOrder("CustomerCode").ToString.Trim)
                    ' The rack position comes from the current full-box serial, which advances
                    ' every DecimalBoxesShipment boxes further down.
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<Rack>", GetRack(SerialNumberFrom, Rack).Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<AAO>", drOrder("AirwaybillArrivalOrder").ToString.Trim)
                    ' Sales program 2 blanks the PO number. SalesProgram must be numeric text, or
                    ' the conversion throws.
                    If CType(drOrder("SalesProgram").ToString, Integer) <> 2 Then
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<PONumber>", drOrder("PoNumber").ToString.Trim)
                    Else
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<PONumber>", "")
                    End If
                    ' "#000" pads to at least three digits, so 7 prints as "007".
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<ExternalSequenceNumber>", Format(drOrder("ExternalSequenceNumber"), "#000"))
                    ' Every occurrence of the first two characters is removed, not only the
                    ' leading pair: "ABXY12AB" becomes "XY12".
                    If Not drOrder.IsNull("FinalCustomerCode") AndAlso drOrder("FinalCustomerCode") <> "" Then
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<FinalCustomerCode>", drOrder("FinalCustomerCode").ToString.Trim.Replace(FinalCustomerCodeRigthTwo, ""))
                    Else
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<FinalCustomerCode>", "")
                    End If

                    LabelZPLUSDA = LabelZPLUSDA.Replace("<RangeSerialNumber>", Format(drOrder("SerialNumber"), "#0000") & "/" & Format(SerialNumberTo, "#0000"))
                    ' <SerialBox> gets the prefix plus the padded consecutive in upper case, such
                    ' as "A0001C". <BarCode> gets the same text without the case change.
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialBox>", Prefix.Trim & Consecutive.Trim.ToUpper)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<BarCode>", Prefix.Trim & Consecutive.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialBoxDecimal>", SerialBox.ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<BoxSizeCode>", drOrder("BoxSizeCode").ToString.Trim)
                    ' Each air waybill number is split: all but its last four characters go to the
                    ' plain field and the last four go to the Tall field. "12345678901" gives
                    ' "1234567" and "8901"; a value shorter than four characters makes Left throw.
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<HomeAWBNumber>", Left(drOrder("HomeAWBNumber").ToString.Trim, drOrder("HomeAWBNumber").ToString.Trim.Length - 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<HomeAWBNumberTall>", Right(drOrder("HomeAWBNumber").ToString.Trim, 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<MasterAWBNumber>", Left(drOrder("MasterAWBNumber").ToString.Trim, drOrder("MasterAWBNumber").ToString.Trim.Length - 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<MasterAWBNumberTall>", Right(drOrder("MasterAWBNumber").ToString.Trim, 4))
                    ' The full-box serial is read before the advance below, so it matches the
                    ' <Rack> value on the same label.
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialFullBoxBox>", Format(SerialNumberFrom, "#0000"))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialNumberItem>", drOrder("SerialNumberItem").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CompanyPropertieValue>", GetCompanyPropertiValue(drOrder("CompanyPropertieName").ToString.Trim))
                    ' With a ratio of 2, boxes 1–2 carry serial 12, boxes 3–4 carry 13 and boxes
                    ' 5–6 carry 14. If the ratio is not a whole number, the equality never holds
                    ' and every box in the pass keeps the starting serial.
                    If DecimalBoxesShipment = SerialNumberItemFrom Then
                        SerialNumberItemFrom = 1
                        SerialNumberFrom = SerialNumberFrom + 1
                    Else
                        SerialNumberItemFrom = SerialNumberItemFrom + 1
                    End If

                    ' With both bounds set, a label is kept only when its consecutive lies between
                    ' them, inclusive. The comparison uses integers in base 10 and base-36
                    ' decoding otherwise: bounds "0000A" (10) and "0000Z" (35) keep "0000F" (15).
                    If ConsecutiveFrom <> "" And ConsecutiveTo <> "" Then
                        If StringBase = 10 Then
                            If CType(Consecutive, Integer) >= CType(ConsecutiveFrom.ToString, Integer) And CType(Consecutive, Integer) <= CType(ConsecutiveTo.ToString, Integer) Then
                                ' A batch closes when the running box count reaches a multiple of
                                ' 60 and that box's label is kept. If the 60th box is filtered
                                ' out, the batch keeps growing until a later multiple whose label
                                ' is kept.
                                If cantitems Mod 60 = 0 Then
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                    lista.Add(bulkCommand)
                                    bulkCommand = ""
                                Else
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                End If
                            End If
                        Else
                            If CInt(ConvertBase36ToBase10(Consecutive)) >= CInt(ConvertBase36ToBase10(ConsecutiveFrom)) And CInt(ConvertBase36ToBase10(Consecutive)) <= CInt(ConvertBase36ToBase10(ConsecutiveTo)) Then
                                If cantitems Mod 60 = 0 Then
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                    lista.Add(bulkCommand)
                                    bulkCommand = ""
                                Else
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                End If

                            End If
                        End If
                    Else
                        ' Without a range, every non-empty label is kept.
                        If LabelZPLUSDA <> "" Then
                            If cantitems Mod 60 = 0 Then
                                bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                lista.Add(bulkCommand)
                                bulkCommand = ""
                            Else
                                bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                            End If
                        End If
                    End If

                Next

            Next

        Next

        ' Adds the last partial batch, which holds labels added after the most recent multiple of
        ' 60.
        If bulkCommand <> "" Then
            lista.Add(bulkCommand)
        End If


        If lista.Count >= 1 Then

            ' Batches go to PrintLabels in order. The first refusal ends the call with False, so
            ' earlier batches have already been sent and later ones are not.
            For Each itemLista As String In lista
                If Not PrintLabels(PrintName, itemLista) Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Builds the same labels and batches as PrintUSDA but returns the batch strings instead of
    ''' printing them. A missing or empty table yields an empty list.
    ''' </summary>
    Public Function PrintUSDAText(ByVal dtOrderShipmentLinesSerialNumbers As DataTable, ByVal CompanyCode As String, ByVal PrintName As String, ByVal ConsecutiveFrom As String, ByVal ConsecutiveTo As String, ByVal Rack As Integer, ByVal CompanyName As String) As List(Of String)
        Dim LabelZPLUSDA As String
        Dim SerialNumberFrom As Integer = 0
        Dim SerialNumberTo As Integer = 0
        Dim VendorCodeCharacterFour As String = ""
        Dim VendorCodeRigthCharacterFour As String = ""
        Dim ProductCode As String = ""
        Dim Consecutive As String = ""
        Dim SerialBox As Integer = 0
        Dim ConsecutivePOS As String = ""
        Dim CharInsert As Char
        Dim bulkCommand As String = ""
        Dim USDACode As String = ""
        Dim BoxesShipment As Integer = 0
        Dim DecimalBoxesShipment As Decimal
        Dim SerialNumberItemFrom As Integer = 1
        Dim SerialNumberItemTo As Integer
        Dim FinalCustomerCodeRigthTwo As String
        Dim BusinessId As String = CompanyCode
        Dim Prefix As String = ""
        Dim StringBase As Integer
        Dim ConsecutiveFromDecimal As String
        Dim ConsecutiveToDecimal As String
        Dim dm As New DBManagerSettings(ConnString)
        Dim General As DataRow = dm.GetGeneralSettings
        Dim cantitems As Integer = 0
        Dim lista As New List(Of String)
        Dim CompanyTypeId As String = General("CompanyTypeId").ToString.Trim

        If ConsecutiveFrom = "0" Then ConsecutiveFrom = ""
        If ConsecutiveTo = "0" Then ConsecutiveTo = ""
        '2.1 Leemos el prefijo
        Prefix = General("Prefix")
        If ConsecutiveFrom <> "" Then
            ConsecutiveFrom = ConsecutiveFrom.Substring(Prefix.Length)
        End If
        If ConsecutiveTo <> "" Then
            ConsecutiveTo = ConsecutiveTo.Substring(Prefix.Length)
        End If

        If dtOrderShipmentLinesSerialNumbers Is Nothing Then Return lista
        If dtOrderShipmentLinesSerialNumbers.Rows.Count <= 0 Then Return lista

        Dim labelZPLUSDATemplate As String = GetLabelTemplate(1, 1)

        ' Rows are handled exactly as in PrintUSDA: an optional second pass for box code E,
        ' required-field checks, then one label per box.
        For Each drOrder As DataRow In dtOrderShipmentLinesSerialNumbers.Rows
            Dim LabelCopies As Integer = 1
            If Not drOrder.IsNull("BoxCode") AndAlso drOrder("BoxCode").ToString.Trim.ToUpper = "E" Then LabelCopies = 2

            For i As Integer = 1 To LabelCopies

                If bulkCommand <> "" Then
                    bulkCommand = bulkCommand & vbCrLf
                End If

                ' Reset for each pass, so the first box takes the row's stored consecutive. From
                ' the second box on, the counter is positive and the consecutive advances by one
                ' per box.
                SerialNumberItemTo = 0

                ' A row missing one of these fields ends the call with the list as it stands.
                ' Batches already closed are returned, while labels still held in bulkCommand are
                ' dropped.
                If drOrder.IsNull("AirwaybillArrivalOrder") Then
                    Return lista
                End If
                If drOrder.IsNull("MasterAWBNumber") Then
                    Return lista
                End If
                If drOrder.IsNull("HomeAWBNumber") Then
                    Return lista
                End If
                If drOrder.IsNull("SerialNumber") Then
                    Return lista
                End If
                If drOrder.IsNull("Consecutive") Then
                    Return lista
                End If

                SerialNumberFrom = drOrder("SerialNumber")
                SerialNumberTo = SerialNumberFrom + (CType(drOrder("FullBoxesShipment"), Integer) - 1)
                If SerialNumberTo < SerialNumberFrom Then SerialNumberTo = SerialNumberFrom
                If SerialNumberTo < 1 Then SerialNumberTo = 1
                Consecutive = drOrder("Consecutive").ToString.Trim
                Consecutive = Consecutive.Substring(Prefix.Length)

                StringBase = General("Base")

                USDACode = GetUSDACode(drOrder("RecipeId").ToString.Trim)
                BoxesShipment = drOrder("BoxesShipment")

                DecimalBoxesShipment = CDec(drOrder("BoxesShipment")) / CDec(drOrder("FullBoxesShipment"))
                SerialNumberItemFrom = 1
                For f As Integer = 1 To BoxesShipment
                    cantitems = cantitems + 1
                    LabelZPLUSDA = labelZPLUSDATemplate


                    ' Base 10 adds one to the padded text, so "00012" becomes 13 and is padded
                    ' again below. Base 36 adds one to SerialBox and re-encodes it in lower case,
                    ' so 361 becomes "a1".
                    If SerialNumberItemTo > 0 Then
                        SerialBox = SerialBox + 1

                        If StringBase <> 10 Then
                            Consecutive = ConvertBase10ToBase36(SerialBox)
                        Else
                            Consecutive = CType(Consecutive, Integer) + 1
                        End If
                    End If


                    ' Recomputed from the possibly advanced consecutive, so <SerialBoxDecimal> and
                    ' the next base-36 increment both start from the same value.
                    If StringBase <> 10 Then
                        SerialBox = ConvertBase36ToBase10(Consecutive.ToString)
                    Else
                        SerialBox = Consecutive
                    End If

                    If Prefix.Length <> 1 Then
                        If Consecutive.Trim.Length < 4 Then
                            Consecutive = StrDup(4 - Consecutive.Length, "0") & Consecutive.Trim
                        End If
                    Else
                        If Consecutive.Trim.Length < 5 Then
                            Consecutive = StrDup(5 - Consecutive.Length, "0") & Consecutive.Trim
                        End If
                    End If
                    VendorCodeCharacterFour = Left(drOrder("VendorCode"), 4)
                    If drOrder("VendorCode").ToString.Length > 4 Then
                        VendorCodeRigthCharacterFour = Right(drOrder("VendorCode"), drOrder("VendorCode").ToString.Length - 5)
                    Else
                        VendorCodeRigthCharacterFour = ""
                    End If
                    FinalCustomerCodeRigthTwo = Left(drOrder("FinalCustomerCode").ToString.Trim, 2)

                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FarmCode>", BusinessId.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FarmName>", CompanyName.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<ProductCode>", USDACode)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<FlowerColor>", VendorCodeCharacterFour.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CCOD>", drOrder("CCOD").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CustomerCode>", drOrder("CustomerCode").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<Rack>", GetRack(SerialNumberFrom, Rack).Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<AAO>", drOrder("AirwaybillArrivalOrder").ToString.Trim)
                    If CType(drOrder("SalesProgram").ToString, Integer) <> 2 Then
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<PONumber>", drOrder("PoNumber").ToString.Trim)
                    Else
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<PONumber>", "")
                    End If
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<ExternalSequenceNumber>", Format(drOrder("ExternalSequenceNumber"), "#000"))
                    If Not drOrder.IsNull("FinalCustomerCode") AndAlso drOrder("FinalCustomerCode") <> "" Then
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<FinalCustomerCode>", drOrder("FinalCustomerCode").ToString.Trim.Replace(FinalCustomerCodeRigthTwo, ""))
                    Else
                        LabelZPLUSDA = LabelZPLUSDA.Replace("<FinalCustomerCode>", "")
                    End If

                    LabelZPLUSDA = LabelZPLUSDA.Replace("<RangeSerialNumber>", Format(drOrder("SerialNumber"), "#0000") & "/" & Format(SerialNumberTo, "#0000"))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialBox>", Prefix.Trim & Consecutive.Trim.ToUpper)
                    ' Here <BarCode> is upper-cased like <SerialBox>, so both fields carry
                    ' identical text.
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<BarCode>", Prefix.Trim & Consecutive.Trim.ToUpper)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialBoxDecimal>", SerialBox.ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<BoxSizeCode>", drOrder("BoxSizeCode").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<HomeAWBNumber>", Left(drOrder("HomeAWBNumber").ToString.Trim, drOrder("HomeAWBNumber").ToString.Trim.Length - 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<HomeAWBNumberTall>", Right(drOrder("HomeAWBNumber").ToString.Trim, 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<MasterAWBNumber>", Left(drOrder("MasterAWBNumber").ToString.Trim, drOrder("MasterAWBNumber").ToString.Trim.Length - 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<MasterAWBNumberTall>", Right(drOrder("MasterAWBNumber").ToString.Trim, 4))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialFullBoxBox>", Format(SerialNumberFrom, "#0000"))
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<SerialNumberItem>", drOrder("SerialNumberItem").ToString.Trim)
                    LabelZPLUSDA = LabelZPLUSDA.Replace("<CompanyPropertieValue>", GetCompanyPropertiValue(drOrder("CompanyPropertieName").ToString.Trim))

                    ' This increment makes every box after the first in a pass take the next
                    ' consecutive.
                    SerialNumberItemTo = SerialNumberItemTo + 1


                    ' Full-box serial advance works as in PrintUSDA: every DecimalBoxesShipment
                    ' boxes, and only when the ratio is a whole number.
                    If DecimalBoxesShipment = SerialNumberItemFrom Then
                        SerialNumberItemFrom = 1
                        SerialNumberFrom = SerialNumberFrom + 1
                    Else
                        SerialNumberItemFrom = SerialNumberItemFrom + 1
                    End If

                    ' Applies the same inclusive range filter and 60-box batch closing as
                    ' PrintUSDA.
                    If ConsecutiveFrom <> "" And ConsecutiveTo <> "" Then
                        If StringBase = 10 Then
                            If CType(Consecutive, Integer) >= CType(ConsecutiveFrom.ToString, Integer) And CType(Consecutive, Integer) <= CType(ConsecutiveTo.ToString, Integer) Then
                                If cantitems Mod 60 = 0 Then
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                    lista.Add(bulkCommand)
                                    bulkCommand = ""
                                Else
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                End If
                            End If
                        Else
                            If CInt(ConvertBase36ToBase10(Consecutive)) >= CInt(ConvertBase36ToBase10(ConsecutiveFrom)) And CInt(ConvertBase36ToBase10(Consecutive)) <= CInt(ConvertBase36ToBase10(ConsecutiveTo)) Then
                                If cantitems Mod 60 = 0 Then
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                    lista.Add(bulkCommand)
                                    bulkCommand = ""
                                Else
                                    bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                End If
                            End If
                        End If
                    Else
                        If LabelZPLUSDA <> "" Then
                            If cantitems Mod 60 = 0 Then
                                bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                                lista.Add(bulkCommand)
                                bulkCommand = ""
                            Else
                                bulkCommand = bulkCommand + LabelZPLUSDA.Trim
                            End If
                        End If
                    End If

                Next

            Next


        Next

        If bulkCommand <> "" Then
            lista.Add(bulkCommand)
        End If


        ' Each entry is one batch of concatenated label text. An empty list means input was
        ' missing or no label was kept.
        Return lista

    End Function

    ''' <summary>
    ''' Turns a serial number into a rack position, "R:&lt;rack&gt;-&lt;slot&gt;", with Rack slots
    ''' per rack. Serial 7 with Rack 5 gives "R:2-2" and serial 8 gives "R:2-3". An exact multiple
    ''' such as 10 gives "R:2 - 5", with spaces; serial 0 gives "R:0 - 5".
    ''' </summary>
    Private Function GetRack(ByVal SerialNumber As Integer, ByVal Rack As Integer) As String
        Dim Residuo As Integer
        ' CInt rounds, so the residue can be negative: 8/5 = 1.6 rounds to 2, giving -2. Only the
        ' zero test uses it, and the other branch recomputes with Fix, which truncates. A Rack of
        ' 0 makes the division infinite, and CInt throws OverflowException.
        Residuo = SerialNumber - (Rack * CInt(SerialNumber / Rack))
        If Residuo = 0 Then
            GetRack = "R:" & (Fix(SerialNumber / Rack).ToString & " - " & Rack.ToString)
        Else
            GetRack = "R:" & (Fix((SerialNumber / Rack) + 1).ToString & "-" & (SerialNumber - (Rack * (Fix(SerialNumber / Rack)))).ToString)
        End If
    End Function

    ''' <summary>
    ''' Picks the USDA code for a recipe from its product explosion. A uniform recipe takes its
    ''' type's stored standard code; a mixed one gets "COB" when each product appears once and "BOQ"
    ''' when any repeats. When no code results, the outcome is "-X-".
    ''' </summary>
    Private Function GetUSDACode(ByVal RecipeId As String) As String

        Dim dm As New Flowers.DataAccess.DBManagerFlowers(ConnString)
        Dim dmSettings As New DBManagerSettings(ConnString)
        Dim general As DataRow = dmSettings.GetGeneralSettings
        Dim USDACode As String
        Dim command As String
        Dim dt As DataTable
        Dim dtFlowerbox As DataTable
        Dim dr() As DataRow
        Dim QtyItemsReal As Integer
        Dim QtyItemsExplosion As Integer
        Dim IsStandarRo As Boolean = False
        Dim isStandarMultiple As Boolean = False
        Dim PreloadItemsOnAutoCompleteControl As Boolean = False
        Dim companyTypeValue As CompanyType = 0

        Dim BoxSizeId As Integer?


        PreloadItemsOnAutoCompleteControl = general("PreloadItemsOnAutoCompleteControl")
        ' The CompanyTypeId setting chooses how uniformity is tested; only Flowers companies
        ' consider flower families.
        companyTypeValue = CType(general("CompanyTypeId").ToString, CompanyType)

        If companyTypeValue = CompanyType.Flowers Then

            ' CLng forces RecipeId to a whole number before it goes into the SQL text. A
            ' non-numeric RecipeId throws here, outside the Try.
            command = " SELECT ProductBoxId, ProductId, TypeId,FlowerFamilyId, COUNT(*) AS CountProduct " & _
           " FROM qryProductBoxesExplosion where ProductBoxId = " & CLng(RecipeId).ToString & " GROUP BY ProductBoxId , ProductId, TypeId, FlowerFamilyId " & _
           " ORDER BY ProductBoxId , ProductId ASC "
            dtFlowerbox = GetDataTable(command)


            ' The recipe counts as uniform when every grouped row shares the first row's
            ' FlowerFamilyId, matched as '' when null, and that family's code is "RO". Rows(0) is
            ' read outside the Try, so a recipe with no explosion rows throws to the caller.
            If dtFlowerbox.Select("FlowerFamilyId = " & IIf(dtFlowerbox.Rows(0)("FlowerFamilyId") IsNot DBNull.Value, dtFlowerbox.Rows(0)("FlowerFamilyId"), "''")).Length = dtFlowerbox.Rows.Count AndAlso GetFlowerFamilyCode(dtFlowerbox.Rows(0)("FlowerFamilyId")) = "RO" Then
                isStandarMultiple = True
            Else
                ' Otherwise the query is rerun without the family, and the recipe counts as
                ' uniform when every row shares the first row's TypeId.
                command = " SELECT ProductBoxId, ProductId, TypeId, COUNT(*) AS CountProduct " & _
                " FROM qryProductBoxesExplosion where ProductBoxId = " & CLng(RecipeId).ToString & " GROUP BY ProductBoxId , ProductId, TypeId " & _
                " ORDER BY ProductBoxId , ProductId ASC "
                dtFlowerbox = GetDataTable(command)

                If dtFlowerbox.Select("TypeId = " & dtFlowerbox.Rows(0)("TypeId")).Length = dtFlowerbox.Rows.Count Then
                    isStandarMultiple = True
                End If
            End If

        Else

            ' Non-flower companies test only TypeId uniformity.
            command = " SELECT ProductBoxId, ProductId, TypeId, COUNT(*) AS CountProduct " & _
           " FROM qryProductBoxesExplosion where ProductBoxId = " & CLng(RecipeId).ToString & " GROUP BY ProductBoxId , ProductId, TypeId " & _
           " ORDER BY ProductBoxId , ProductId ASC "
            dtFlowerbox = GetDataTable(command)

            If dtFlowerbox.Select("TypeId = " & dtFlowerbox.Rows(0)("TypeId")).Length = dtFlowerbox.Rows.Count Then
                isStandarMultiple = True
            End If
        End If

        Try

            If Not dtFlowerbox Is Nothing AndAlso dtFlowerbox.Rows.Count >= 1 Then

                If isStandarMultiple Then
                    ' A uniform recipe takes the USDACode of the first returned row for its type.
                    ' If no row exists, Rows(0) throws into the Catch below.
                    command = " SELECT USDACode FROM tblBulkFlowersStandard WHERE FlowerTypeId = " & dtFlowerbox.Rows(0)("TypeId").ToString & " AND USDACode IS NOT NULL"
                    dt = GetDataTable(command)
                    USDACode = dt.Rows(0)("USDACode")
                Else
                    ' A mixed recipe is regrouped by product only: "COB" when every product has a
                    ' count of 1, "BOQ" when any product appears more than once.
                    command = " SELECT ProductBoxId, ProductId, COUNT(*) AS CountProduct " &
                " FROM qryProductBoxesExplosion where ProductBoxId = " & CLng(RecipeId).ToString & " GROUP BY ProductBoxId , ProductId " &
                " ORDER BY ProductBoxId , ProductId ASC "
                    dtFlowerbox = GetDataTable(command)

                    If dtFlowerbox.Select("CountProduct = 1").Length = dtFlowerbox.Rows.Count Then
                        USDACode = "COB"
                    Else
                        USDACode = "BOQ"
                    End If
                End If

            End If

        Catch e As Exception

            ' RecipeId is a string compared with 0 under late binding. Only that case sets a code
            ' here; any other failure leaves USDACode unset for the block below.
            If RecipeId = 0 Then
                USDACode = "-X-"
            End If

        End Try

        Try
            ' A USDACode still set to Nothing throws on Trim, which is caught and turned
            ' into "-X-".
            GetUSDACode = USDACode.Trim
        Catch
            GetUSDACode = "-X-"
        End Try


    End Function

    ''' <summary>
    ''' Takes the remainder mod 36 as each next-lowest digit, maps 10–35 to lower-case letters
    ''' through Chr(Residuo + 87) (10 becomes "a"), and divides down with Int. For 361: remainder 1,
    ''' then 10, giving "a1". The loop tests at its end, so 0 yields "0".
    ''' </summary>
    Public Function ConvertBase10ToBase36(ByVal intNumber As Integer) As String
        Dim Residuo As Integer
        Dim Temp As Integer
        Dim separador As Integer = 36
        Dim Rt As String = ""

        Temp = intNumber

        Do
            Residuo = Temp Mod separador

            If Residuo > 9 Then
                Rt = Chr(Residuo + 87) & Rt
            Else
                Rt = CType(Residuo, String) & Rt
            End If

            Temp = Int(Temp / separador)
        Loop While Temp
        Return Rt
    End Function

    ''' <summary>
    ''' Adds digit × 36^position, working from the rightmost character. Letters are upper-cased and
    ''' valued as Asc − 55, so "A" is 10 and "Z" is 35. "A1" gives 10×36 + 1 = 361, leading zeros
    ''' add nothing, and "" gives 0. The result is a Double that callers narrow with CInt or by
    ''' assignment to Integer.
    ''' </summary>
    Function ConvertBase36ToBase10(ByVal Base36Number As String) As Double
        Dim iNumericChar As Long
        Dim iAsciiChar As String
        Dim Exponent As Long

        Exponent = Len(Base36Number)
        For iNumericChar = Len(Base36Number) To 1 Step -1
            iAsciiChar = UCase(Mid(Base36Number, iNumericChar, 1))

            ' IIf evaluates both arms, so Asc is also computed for digit characters, but only the
            ' digit's own value is added.
            ConvertBase36ToBase10 = ConvertBase36ToBase10 + IIf(IsNumeric(iAsciiChar), iAsciiChar, Asc(iAsciiChar) - 55) * (36 ^ (Len(Base36Number) - iNumericChar))
        Next iNumericChar
    End Function

End Class
