' Builds one printable bill of lading for an order and returns it as a single HTML string. It
' first appends a fixed page layout that holds angle-bracket tokens. It then reads the company row
' and the order row and replaces each token with a trimmed, mostly HTML-encoded value. Next it
' builds a carrier-information table from the order lines, pads it with blank rows and splices it
' into the page. Style tokens are replaced last, because the carrier table carries those tokens
' too. Data comes from DataManagerCompanies, DataManagerSales and a second DataManagerShipping,
' all built on this instance's Database.
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.Common

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Prints"


    ''' <summary>
    ''' Builds the whole page in two phases: layout first, then data substitution through
    ''' StringBuilder.Replace, which replaces every occurrence of a token. Preconditions:
    ''' GetCompanyInfo(CompanyId) and GetOrder(OrderId) must each return at least one row, because
    ''' Rows(0) on an empty table throws. The order row must carry non-null DueDate, Customer,
    ''' Carrier, InvoiceId and TotalBoxes, since those are converted without a DBNull check. Nothing
    ''' is written back to the database.
    ''' </summary>
    Public Function GetSingleBillOfLadingWalmartHTMLString(ByVal OrderId As Integer, ByVal CompanyId As Integer) As String
        Dim sb As New System.Text.StringBuilder
        ' Used twice with different sources. It first holds the order's TotalBoxes for the
        ' customer-order section. It is then reset and re-summed from the order lines for the
        ' carrier grand total, so the two printed totals can differ.
        Dim Boxes As Integer
        ' Holds the order's PONumber. The full value prints as the customer PO number, and its
        ' first four characters fill both the DC # and Destination cells.
        Dim DCNumber As String
        '-- Company -------------------------------------------------
        Dim _DataManagerCompanies As New DataManagerCompanies(Me.Database)
        Dim dtCompany As DataTable
        Dim rowCompany As DataRow
        Dim CompanyName, CompanyAddress, CompanyCityStateZipCode As String
        ' A fixed literal printed in the SID# cell for every company. It is not read from the
        ' company row and is inserted without HTML encoding.
        Dim CompanySIDNumber As String = "442601840"
        '-- Order ---------------------------------------------------
        Dim _DataManagerSales As New DataManagerSales(Me.Database)
        ' A separate DataManagerShipping on the same Database, used only to fetch the order lines
        ' for the carrier table.
        Dim _DataManagerShipping As New DataManagerShipping(Me.Database)
        Dim dtInvoice As DataTable
        Dim rowInvoice As DataRow
        '-------------------------------------------------------------
        Dim City, State As String
        ' City and State start as empty strings so a null column leaves an empty segment rather
        ' than failing. For example, a null City with State "NY" and ZipCode "10001" prints
        ' "/NY/10001".
        City = ""
        State = ""
        ' Default reefer temperature. The order's TemperatureBOL replaces it only when that column
        ' is not null.
        Dim SetTemperature As String = "35"
        ' The layout is appended before any data is read. Every dynamic spot is an angle-bracket
        ' token that a later Replace fills in.
        sb.Append("<div style=Z-INDEX: 100; WIDTH: 8in; POSITION: absolute; HEIGHT: 11in>")
        sb.Append("<table border='0' style='BORDER-RIGHT: black 1px solid; BORDER-TOP: black 1px solid; BORDER-LEFT: black 1px solid; WIDTH: 100%'>")
        sb.Append("<tr height='25'>")
        sb.Append("<td width='110' valign='bottom'>Date:</td>")
        ' Tokens ending in HTML are filled with data values. Inserted values are HTML-encoded, so
        ' a "<" in the data becomes "&lt;" and cannot form a token that a later Replace would
        ' match.
        sb.Append("<td width='150' valign='bottom'><label class='<lblfield>' id='lblDueDate' runat='server'><lblDueDateHTML></label></td>")
        sb.Append("<td width='120' valign='bottom' style='FONT-WEIGHT: bold;FONT-SIZE: 10pt'>BILL OF ")
        sb.Append("LADING</td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("<table border='0' style='WIDTH: 100%' cellSpacing='1' bgColor='black'>")
        sb.Append("<tr bgColor='white'>")
        sb.Append("<td width='55%' valign='top'>")
        ''-------------------------------------------------------------------------------------
        sb.Append("<table style='WIDTH:100%' border='0'>")
        '------- Ship From -----------------------------------------------------------------
        sb.Append("<tr>")
        ' <tdheader> sits inside the td tag itself. It becomes a full style attribute only at the
        ' end of the method.
        sb.Append("<td <tdheader> align='center' colspan='4'>SHIP FROM</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td width='80'>Name:</td>")
        sb.Append("<td colSpan='3' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblCompany' runat='server'><lblCompanyHTML></label></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr>")
        sb.Append("<td>Address:</td>")
        sb.Append("<td colSpan='3' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblAddressCompany' runat='server'><lblAddressCompanyHTML></label></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr>")
        sb.Append("<td>City/State/Zip:</td>")
        sb.Append("<td colSpan='3' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblCityStateCompany' runat='server'><lblCityStateCompanyHTML></label></td>")
        sb.Append("</tr>")
        '---
        sb.Append("<tr>")
        sb.Append("	<td>SID#:</td>")
        sb.Append("<td style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblSID' runat='server'><lblSIDHTML></label></td>")
        sb.Append("<td width='40'>FOB:</td>")
        ' The FOB mark under Ship From is a fixed red X, not taken from data.
        sb.Append("<td style='FONT-WEIGHT: bold; COLOR: red' width='50'>X</td>")
        sb.Append("</tr>")
        ''------- Ship To --------------------------------------------------------------------
        sb.Append("<tr>")
        sb.Append("<td <tdheader> align='center' colSpan='4'><b>SHIP TO</b>")
        sb.Append("</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Name:</td>")
        sb.Append("<td style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblCustomer' runat='server'><lblCustomerHTML></label></td>")
        sb.Append("<td>DC #:</td>")
        sb.Append("<td style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblDC' runat='server'><lblDCHTML></label></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr>")
        sb.Append("<td>Address:</td>")
        sb.Append("<td colSpan='3' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblAddress' runat='server'><lblAddressHTML></label></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr>")
        sb.Append("<td>City/State/Zip:</td>")
        sb.Append("<td colSpan='3' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblCityState' runat='server'><lblCityStateHTML></label></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr>")
        sb.Append("<td>CID#:</td>")
        ' The CID and customer FOB labels have no token, so they always print empty. The same
        ' holds for the three third-party freight fields below.
        sb.Append("<td><label class='<lblfield>' id='lblCID' runat='server'></label></td>")
        sb.Append("<td>FOB:</td>")
        sb.Append("<td><label class='<lblfield>' id='lblFOBCustomer' runat='server'></label></td>")
        sb.Append("</tr>")
        '--- Third Party Freight -------------------------------------------------------------
        sb.Append("<tr>")
        sb.Append("<td style='font-size:8pt;font-family:arial;font-weight:bold;color:white;background-color:black;' align='center' colSpan='4'><b>THIRD PARTY FREIGHT CHARGES BILL ")
        sb.Append("TO</b>")
        sb.Append("</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td width='91'>Name:</td>")
        ' These widths and two-cell rows differ from the four-column rows above. The third-party
        ' rows fill only their first two cells.
        sb.Append("<td width='238' style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblNameThirdParty' runat='server'></label></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Address:</td>")
        sb.Append("<td style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblAddressThirdParty' runat='server'></label></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>City/State/Zip:</td>")
        sb.Append("<td style='FONT-WEIGHT: bold'><label class='<lblfield>' id='lblCityStateThirdParty' runat='server'></label></td>")
        sb.Append("</tr>")
        ''-------------------------------------------------------------------------------------
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td colspan='4' style='BORDER-TOP: black 1px solid'>SPECIAL INSTRUCTIONS</td>")
        sb.Append("</tr>")
        sb.Append("<tr height='25'>")
        ' Replaced with the "Set reefer at N F continuous run" sentence, built from SetTemperature
        ' once the order row is read.
        sb.Append("<td colspan='4' vAlign='middle' align='center'><lblTemperatureBOL></td>")
        sb.Append("</tr>")
        sb.Append("	<tr height='25'>")
        sb.Append("<td colspan='4' vAlign='middle' align='center'>**Product received under 38° F**</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("</td>")
        '' *******************************************************************************
        sb.Append("<td width='45%' valign='top'>")
        sb.Append("<table style='WIDTH: 100%' border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='140'>Bill of Lading Number:</td>")
        ' rowspan='5' lets the large invoice number span this row plus the four spacer rows that
        ' follow.
        sb.Append("<td rowspan='5' valign='middle'><label class='<lblfield>' style='FONT-SIZE:20pt' id='lblInvoiceId' runat='server'><lblInvoiceHTML></label></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        '-
        sb.Append("<table style='BORDER-TOP: black 1px solid; WIDTH: 100%' border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='125'>CARRIER NAME:</td>")
        sb.Append("<td><label class='<lblfield>' id='lblCarrier' runat='server'><lblCarrierHTML></label></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Trailer Number:</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>Seal Number(s):</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        '-
        sb.Append("<table style='BORDER-TOP: black 1px solid; WIDTH: 100%' border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='70'>SCAC:</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>PO Number:</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        ''-
        sb.Append("<table style='BORDER-TOP: black 1px solid; WIDTH: 100%' border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='125'>Freight Charge Terms:</td>")
        ' <tdcomment> is placed inside a class attribute. It is replaced with small-font CSS text
        ' in the last step.
        sb.Append("<td class='<tdcomment>'>(Freight charges are prepaid unless marked otherwise)</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td colspan='2' align='center'>Prepaid____ Collect____ 3rd Party____</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        ''-
        sb.Append("<table style='BORDER-TOP: black 1px solid; WIDTH: 100%' border='0'>")
        sb.Append("<tr>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td width='100' class='<tdcomment>' align='right'>(check box)</td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        '' *******************************************************************************
        sb.Append("</td>")
        sb.Append("</tr>")
        ''************************************************************************************ 
        ''' ******************* CUSTOMER ORDER ***********************************************
        ''************************************************************************************ 
        '''  ***************** Customer Order ***********************************************
        sb.Append("<tr bgColor='white'>")
        sb.Append("<td colSpan='2'>")
        sb.Append("<table style='WIDTH: 100%' cellSpacing='1' bgColor='black'>")
        sb.Append("<tr>")
        sb.Append("<td <tdheader> align='center' colSpan='8'>CUSTOMER ORDER INFORMATION</td>")
        sb.Append("</tr>")
        sb.Append("<tr align='center' bgColor='white'>")
        sb.Append("<td width='200' rowSpan='2' valign='top'>CUSTOMER PURCHASE<br>")
        sb.Append("	ORDER NUMBER</td>")
        sb.Append("<td width='48' rowSpan='2' valign='top'>#<br>")
        sb.Append("	PKGS</td>")
        sb.Append("<td rowSpan='2'>WEIGHT</td>")
        sb.Append("<td rowSpan='2' colspan='2'>PALLETS /<br>")
        sb.Append("	SLIP<br>")
        sb.Append("(circle one)</td>")
        sb.Append("<td colSpan='3'>ADDITIONAL SHIPPER INFORMATION</td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr align='center' bgColor='white'>")
        sb.Append("<td width='190'>Destination</td>")
        sb.Append("<td width='60'>Dept</td>")
        sb.Append("<td width='190'>Must Arrive by Date</td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr bgcolor='white' class='<trfield>'>")
        sb.Append("<td><label class='<lblfield>' id='lblCustomerPONumber' runat='server'><lblCustomerPONumberHTML></label></td>")
        sb.Append("<td align='right'><label class='<lblfield>' id='lblBoxes' runat='server'><lblBoxesHTML></label></td>")
        sb.Append("<td></td>")
        ' "Y" under pallets/slip and "84" under Dept are fixed literals printed for every order.
        sb.Append("<td width='40' align='center'>Y</td>")
        sb.Append("<td width='40'></td>")
        sb.Append("<td><label class='<lblfield>' id='lblDestination' runat='server'><lblDestinationHTML></label></td>")
        sb.Append("<td>84</td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr bgcolor='white'>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr bgcolor='white'>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr bgcolor='white'>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr bgcolor='white'>")
        sb.Append("<td>&nbsp;</td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("	<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("<td></td>")
        sb.Append("</tr>")
        '-
        sb.Append("<tr bgcolor='white'>")
        sb.Append("<td>GRAND TOTAL</td>")
        sb.Append("<td align='right'><label class='<lblfield>' id='lblTotalBoxes' runat='server'><lblTotalBoxesHTML></label></td>")
        ' The weight grand total is the literal 0. The weight cell in the data row above is left
        ' empty.
        sb.Append("<td class='<tdfield>' align='right'>0</td>")
        sb.Append("<td bgcolor='silver' colspan='5'></td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("</td>")
        sb.Append("</tr>")
        ''' ******************* CARRIER INFORMATION ******************************************
        sb.Append("	<tr bgColor='white'>")
        sb.Append("<td colSpan='2'>")
        ' <divCarrierInformationHTML> is replaced by the whole carrier table, which is built from
        ' the order lines after the header data has been filled in.
        sb.Append("	<div id='divCarrierInformation' style='WIDTH: 100%' runat='server'><divCarrierInformationHTML></div>")
        sb.Append("</td>")
        sb.Append("</tr>")
        ''' ******************* NOTES AND SIGNATURES *****************************************
        sb.Append("<tr bgColor='white'>")
        sb.Append("	<td colSpan='2'>")
        sb.Append("	<table cellSpacing='1' bgColor='black' border='0' width='100%'>")
        sb.Append("	<tr bgColor='white'>")
        sb.Append("	<td class='<tdcomment>' vAlign='top' width='55%'>")
        sb.Append("		Where the rate is dependent on value, shippers are required to state ")
        sb.Append("		specifically in writing the<br>")
        sb.Append("	<br>")
        sb.Append("	agreed or declared value of the property as follows:<br>")
        sb.Append("	<br>")
        sb.Append("shipper to be not<br>")
        sb.Append("	<br>")
        sb.Append("	exceding ____________ per ___________'")
        sb.Append("</td>")
        sb.Append("<td width='45%' style='PADDING-LEFT:70px' valign='top'>")
        sb.Append("	COD Amount $<br>")
        sb.Append("Fee Terms:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp; Prepaid:")
        sb.Append("	</td>")
        sb.Append("</tr>")
        sb.Append("<tr bgColor='white'>")
        sb.Append("<td vAlign='top' colSpan='2'>NOTE: Liability Limitation for loss or damage in ")
        sb.Append("this shipment may be applicable. See 49 U.S.C. - 14706(c)(1)(A) and (B)</td>")
        sb.Append("</tr>")
        sb.Append("<tr bgColor='white' vAlign='top'>")
        sb.Append("<td class='<tdcomment>'>RECEIVED, subject to individually determined rates or ")
        sb.Append("	contracts that have been agreed upon in<br>")
        sb.Append("<br>")
        sb.Append("	writing between the carrier and shipper, otherwise to the rates, ")
        sb.Append("	classifications and rules that have<br> ")
        sb.Append("<br>")
        sb.Append("	been established by the carrier and are available to the shipper, on request, ")
        sb.Append("	and to all applicable<br>")
        sb.Append("	<br>")
        sb.Append("	state and federal regulations.")
        sb.Append("</td>")
        sb.Append("	<td class='<tdcomment>'>")
        sb.Append("	The carrier shall not make delivery of this shipment without payment of freight ")
        sb.Append("	and all other<br>")
        sb.Append("	<br>")
        sb.Append("	lawful charges<br>")
        sb.Append("	<br>")
        sb.Append("<br>")
        sb.Append("	<br>")
        sb.Append("<font style='FONT-SIZE: 8pt'>___________________________________Shipper Signature</font>")
        sb.Append("	</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        '-
        sb.Append("<table cellSpacing='1' width='100%' bgColor='black'>")
        sb.Append("	<tr vAlign='top' bgColor='white'>")
        sb.Append("	<td width='30%'>")
        sb.Append("	SHIPPER SIGNATURE / DATE<br>")
        sb.Append("	<br>")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        ' The shipper date and the second date further down both come from the order's DueDate,
        ' formatted as day plus abbreviated month name.
        sb.Append("	<label class='<lblfield>' id='lblDateShipping' runat='server'><lblDateShippingHTML></label>")
        sb.Append("	<br>")
        sb.Append("	<br>")
        sb.Append("	<br>")
        sb.Append("	<font style='COLOR:red'>Signature</font>")
        sb.Append("	</td>")
        sb.Append("	<td>")
        sb.Append("	<table width='100%'>")
        sb.Append("	<tr style='TEXT-DECORATION:underline'>")
        sb.Append("		<td width='100'>Trailer Loaded</td>")
        sb.Append("		<td>Freight Counted</td>")
        sb.Append("	</tr>")
        sb.Append("		<tr>")
        sb.Append("		<td></td>")
        sb.Append("	<td></td>")
        sb.Append("</tr>")
        sb.Append("	<tr>")
        sb.Append("	<td style='PADDING-LEFT:5px'>By Shipper</td>")
        sb.Append("	<td style='PADDING-LEFT:5px'>By Shipper</td>")
        sb.Append("	</tr>")
        sb.Append("<tr>")
        sb.Append("	<td></td>")
        sb.Append("	<td></td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td style='PADDING-LEFT:5px'>By Driver</td>")
        sb.Append("		<td style='PADDING-LEFT:5px'>By Driver</td>")
        sb.Append("	</tr>")
        sb.Append("	<tr>")
        sb.Append("	<td></td>")
        sb.Append("	<td></td>")
        sb.Append("</tr>")
        sb.Append("	<tr>")
        sb.Append("	<td></td>")
        sb.Append("	<td>By Driver/Pieces</td>")
        sb.Append("	</tr>")
        sb.Append("	</table>")
        sb.Append("	</td>")
        sb.Append("<td width='25%'>")
        sb.Append("<br>")
        sb.Append("<br>")
        sb.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ")
        sb.Append("	&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
        sb.Append("	<label class='<lblfield>' id='lblDate' runat='server'><lblDateHTML></label>")
        sb.Append("	<br>")
        sb.Append("	<br>")
        sb.Append("	<br>")
        sb.Append("	<font style='COLOR:red'>Signature</font>")
        sb.Append("	</td>")
        sb.Append("	</tr>")
        sb.Append("	</table>")
        sb.Append("	</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        ' The layout is complete here. Everything below only fills tokens, so the order of the
        ' Replace calls matters only for the style tokens at the end.
        sb.Append("</div>")

        '-- Company -------------------------------------------------
        dtCompany = _DataManagerCompanies.GetCompanyInfo(CompanyId)
        ' Only the first company row is used. Name, Address, City, State and ZipCode are trimmed
        ' through late-bound calls on the column values.
        rowCompany = dtCompany.Rows(0)
        CompanyName = rowCompany("Name").trim
        CompanyAddress = rowCompany("Address").trim
        ' Joins with slashes: City "Miami", State "FL", ZipCode "33101" gives "Miami/FL/33101".
        CompanyCityStateZipCode = CStr(rowCompany("City").trim) + "/" + CStr(rowCompany("State").trim) + "/" + CStr(rowCompany("ZipCode").trim)

        sb = sb.Replace("<lblCompanyHTML>", System.Net.WebUtility.HtmlEncode(CompanyName))
        sb = sb.Replace("<lblAddressCompanyHTML>", System.Net.WebUtility.HtmlEncode(CompanyAddress))
        sb = sb.Replace("<lblCityStateCompanyHTML>", System.Net.WebUtility.HtmlEncode(CompanyCityStateZipCode))
        ' The SID value is a fixed digit string, so it is inserted without encoding.
        sb = sb.Replace("<lblSIDHTML>", CompanySIDNumber)

        ''' -- Customer PO Number
        dtInvoice = _DataManagerSales.GetOrder(OrderId)
        rowInvoice = dtInvoice.Rows(0)
        ' A null PONumber becomes "". Left of "" is "", so the PO number, DC # and Destination
        ' cells all print blank.
        If Not rowInvoice("PONumber") Is DBNull.Value Then
            DCNumber = CStr(rowInvoice("PONumber")).Trim
        Else
            DCNumber = ""
        End If

        ' Overrides the default "35" only when the column holds a value. The value is trimmed but
        ' not checked as a number.
        If Not rowInvoice("TemperatureBOL") Is DBNull.Value Then
            SetTemperature = CStr(rowInvoice("TemperatureBOL")).Trim
        End If

        Dim sbTemperature As New System.Text.StringBuilder
        ' The temperature is encoded before formatting because it comes from the database and is
        ' placed straight into the page.
        sbTemperature.AppendFormat("**Set reefer at {0} F continuous run**", System.Net.WebUtility.HtmlEncode(SetTemperature))

        sb = sb.Replace("<lblTemperatureBOL>", sbTemperature.ToString)
        ' "#000000" pads the invoice id to at least six digits: 1234 prints "001234" and 1234567
        ' prints "1234567".
        sb = sb.Replace("<lblInvoiceHTML>", Format(rowInvoice("InvoiceId"), "#000000"))
        sb = sb.Replace("<lblCustomerHTML>", System.Net.WebUtility.HtmlEncode(CStr(rowInvoice("Customer")).Trim))
        ' Left keeps at most four characters: "60941234" gives "6094", and a shorter value such as
        ' "12" is returned whole.
        sb = sb.Replace("<lblDCHTML>", System.Net.WebUtility.HtmlEncode(Left(DCNumber, 4)))
        ' CDate requires a non-null DueDate. The header uses month/day/four-digit-year, while the
        ' two signature dates below use day and abbreviated month name.
        sb = sb.Replace("<lblDueDateHTML>", CDate(rowInvoice("DueDate")).ToString("MM/dd/yyyy"))
        sb = sb.Replace("<lblDateShippingHTML>", CDate(rowInvoice("DueDate")).ToString("dd-MMM"))
        sb = sb.Replace("<lblDateHTML>", CDate(rowInvoice("DueDate")).ToString("dd-MMM"))

        ' The customer address is replaced only when the column holds a value.
        If Not rowInvoice("Address") Is DBNull.Value Then
            sb = sb.Replace("<lblAddressHTML>", System.Net.WebUtility.HtmlEncode(CStr(rowInvoice("Address")).Trim))
        End If

        If Not rowInvoice("City") Is DBNull.Value Then
            City = rowInvoice("City").ToString.Trim
        End If
        If Not rowInvoice("State") Is DBNull.Value Then
            State = rowInvoice("State").ToString.Trim
        End If

        ' Zip is optional: City "Austin", State "TX" and a null ZipCode print "Austin/TX". With
        ' ZipCode "78701" they print "Austin/TX/78701".
        If rowInvoice("ZipCode") Is DBNull.Value Then
            sb = sb.Replace("<lblCityStateHTML>", System.Net.WebUtility.HtmlEncode(City + "/" + State))
        Else
            sb = sb.Replace("<lblCityStateHTML>", System.Net.WebUtility.HtmlEncode(City + "/" + State + "/" + rowInvoice("ZipCode").ToString.Trim))
        End If


        ' Carrier is converted with CStr and no DBNull check, so the order must have a carrier
        ' value.
        sb = sb.Replace("<lblCarrierHTML>", System.Net.WebUtility.HtmlEncode(CStr(rowInvoice("Carrier")).Trim))
        ' TotalBoxes from the order row fills both the data-row box count and the grand total of
        ' the customer-order table.
        Boxes = CInt(rowInvoice("TotalBoxes"))

        sb = sb.Replace("<lblCustomerPONumberHTML>", System.Net.WebUtility.HtmlEncode(DCNumber))
        sb = sb.Replace("<lblBoxesHTML>", Boxes.ToString)
        sb = sb.Replace("<lblDestinationHTML>", System.Net.WebUtility.HtmlEncode(Left(DCNumber, 4)))
        sb = sb.Replace("<lblTotalBoxesHTML>", Boxes.ToString)

        ''************************************************************************************ 
        ''' ******************* CARRIER INFORMATION ******************************************
        ''************************************************************************************ 
        Dim sbCarrierInformation As New System.Text.StringBuilder
        Dim dtItems As DataTable
        Dim rowItem As DataRow
        Dim BoxedPallets, TotalBoxedPallets As Double
        ' Row counter for the carrier table. It starts at 2 and grows by one per printed item row,
        ' and it decides how many blank filler rows are appended.
        Dim MaxRows As Integer = 2
        ' Reset so Boxes can now sum the line boxes for the carrier-table grand total, separately
        ' from the order's TotalBoxes used above.
        Boxes = 0

        sbCarrierInformation.Clear()
        dtItems = _DataManagerShipping.GetOrderLines(OrderId)

        sbCarrierInformation.Append("<table style='WIDTH: 100%;' cellSpacing='1' bgColor='black' border='0'>")
        sbCarrierInformation.Append("<tr>")
        sbCarrierInformation.Append("		<td <tdheader> align='center' colSpan='10'>CARRIER INFORMATION</td>")
        sbCarrierInformation.Append("</tr>")
        sbCarrierInformation.Append("	<tr align='center' bgColor='white'>")
        sbCarrierInformation.Append("		<td colSpan='2'>HANDLING UNIT</td>")
        sbCarrierInformation.Append("		<td colSpan='2'>PACKAGE</td>")
        sbCarrierInformation.Append("		<td  width='45' rowSpan='2'>WEIGHT</td>")
        sbCarrierInformation.Append("		<td width='35' rowSpan='2'><br>H.M<br>(X)</td>")
        sbCarrierInformation.Append("		<td width='260' >COMMODITY DESCRIPTION</td>")
        sbCarrierInformation.Append("		<td width='121' >COUNTRY OF ORIGIN</td>")
        sbCarrierInformation.Append("		<td colSpan='2'>LTL ONLY</td>")
        sbCarrierInformation.Append("	</tr>")
        sbCarrierInformation.Append("	<tr align='center' bgColor='white' vAlign='top'>")
        sbCarrierInformation.Append("		<td width='25'>QTY</td>")
        sbCarrierInformation.Append("		<td width='50'>TYPE</td>")
        sbCarrierInformation.Append("		<td width='25' >QTY</td>")
        sbCarrierInformation.Append("		<td width='30'>TYPE</td>")
        sbCarrierInformation.Append("		<td style='FONT-WEIGHT: bolder' align='left'>DESCRIPTION OF PRODUCT</td>")
        sbCarrierInformation.Append("		<td >&nbsp;</td>")
        sbCarrierInformation.Append("		<td width='35'>NMFC #</td>")
        sbCarrierInformation.Append("		<td width='70'>CLASS</td>")
        sbCarrierInformation.Append("</tr>")
        Dim UPCComments As String = "Product Of Colombia"
        ' One table row is written for each order line with a nonzero box count. That row's
        ' pallets and boxes are also added to the running totals.
        For Each rowItem In dtItems.Rows
            ' Lines with zero boxes are skipped completely. They add no row, no pallets, no boxes
            ' and do not raise MaxRows.
            If Not rowItem("Boxes") = 0 Then
                ' The origin text is reset for each row. When the UPCComments column is missing or
                ' null, the default text is used, so a previous row's value never carries over.
                If dtItems.Columns.IndexOf("UPCComments") = -1 Then
                    UPCComments = "Product Of Colombia"
                Else
                    If Not rowItem("UPCComments") Is DBNull.Value Then
                        UPCComments = rowItem("UPCComments").ToString.Trim
                    Else
                        UPCComments = "Product Of Colombia"
                    End If
                End If
                sbCarrierInformation.Append("<tr bgcolor='white' align='center' class='<trfield>'>")
                ' Pallets are boxes divided by boxes per pallet, rounded to two places. For
                ' example, 45 boxes at 20 per pallet gives 2.25, and 50 at 30 gives 1.67.
                BoxedPallets = Math.Round(rowItem("Boxes") / rowItem("BoxesPerPallet"), 2)
                sbCarrierInformation.AppendFormat("<td align='center'>{0}</td>", BoxedPallets.ToString("0.00"))
                sbCarrierInformation.Append("		<td align='left'>PLTS</td>")
                sbCarrierInformation.AppendFormat("		<td align='right'>{0}</td>", System.Net.WebUtility.HtmlEncode(CStr(rowItem("Boxes")).Trim))
                sbCarrierInformation.Append("		<td align='left'>CTNS</td>")
                sbCarrierInformation.Append("		<td>&nbsp;</td>")
                sbCarrierInformation.Append("		<td>&nbsp;</td>")
                ' With a Slot value, the description prints as the product name followed by "#"
                ' and the slot. Without one, only the name prints.
                If rowItem("Slot") Is DBNull.Value Then
                    sbCarrierInformation.AppendFormat("		<td align='left'>{0}</td>", System.Net.WebUtility.HtmlEncode(CStr(rowItem("Name")).Trim))
                Else
                    sbCarrierInformation.AppendFormat("		<td align='left'>{0}&nbsp;&nbsp;#{1}</td>", System.Net.WebUtility.HtmlEncode(CStr(rowItem("Name")).Trim), System.Net.WebUtility.HtmlEncode(CStr(rowItem("Slot")).Trim))
                End If

                ' The origin text goes in the country-of-origin column at an 8px font.
                sbCarrierInformation.AppendFormat("		<td style='font-size:8px;'>{0}</td>", System.Net.WebUtility.HtmlEncode(UPCComments.Trim))
                sbCarrierInformation.Append("		<td>&nbsp;</td>")
                ' The box dimensions print as length x width x height in the NMFC/class area. Each
                ' is converted with ToString, so a null dimension prints as an empty segment.
                sbCarrierInformation.AppendFormat("		<td>{0}&nbsp;x&nbsp;{1}&nbsp;x&nbsp;{2}</td>", System.Net.WebUtility.HtmlEncode(rowItem("BoxLength").ToString), System.Net.WebUtility.HtmlEncode(rowItem("BoxWidth").ToString), System.Net.WebUtility.HtmlEncode(rowItem("BoxHeight").ToString))
                sbCarrierInformation.Append("	</tr>")
                ' The pallet total sums the already-rounded per-line values. Lines of 2.25 and
                ' 1.67 give 3.92, not the rounded sum of the raw ratios.
                TotalBoxedPallets += BoxedPallets
                Boxes += CInt(rowItem("Boxes"))
                MaxRows = MaxRows + 1
            End If
        Next

        ' Blank rows are appended only while MaxRows is below 12. The loop runs from 0 to 12 -
        ' MaxRows inclusive. With no item rows, MaxRows is 2 and 11 blank rows are added. With 5
        ' item rows, MaxRows is 7 and 6 are added. With 10 or more item rows, none are added.
        If MaxRows < 12 Then
            For lngIndex As Integer = 0 To (12 - MaxRows)
                sbCarrierInformation.Append("<tr bgColor='white' align='center'>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("	<td>&nbsp;</td>")
                sbCarrierInformation.Append("</tr>")

            Next
        End If
        ' The grand total row shows the summed pallets and the summed line boxes. Weight is the
        ' literal 0, and the unused columns are shaded silver.
        sbCarrierInformation.Append("<tr bgcolor='white' align='center' class='<trfield>'>")
        sbCarrierInformation.AppendFormat("<td>{0}</td>", TotalBoxedPallets.ToString("0.00"))
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.AppendFormat("		<td align='right'>{0}</td>", CStr(Boxes))
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.Append("		<td align='right'>0</td>")
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.Append("		<td>GRAND TOTAL</td>")
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.Append("		<td bgcolor='silver'>&nbsp;</td>")
        sbCarrierInformation.Append("	</tr>")
        sbCarrierInformation.Append("</table>")
        ' The carrier table is inserted without encoding because it is markup. Its <tdheader> and
        ' <trfield> tokens are resolved by the style replacements that follow.
        sb = sb.Replace("<divCarrierInformationHTML>", sbCarrierInformation.ToString)

        ' The style tokens are replaced last, after the carrier table has been spliced in, so that
        ' its tokens are caught too. Doing this earlier would leave them as literal text. Each
        ' token is replaced everywhere it occurs.
        sb = sb.Replace("<lblfield>", "font-size:8pt;font-family:arial;font-weight:bold;font-style:italic")
        sb = sb.Replace("<tdheader>", "style='font-size:8pt;font-family:arial;font-weight:bold;color:white;background-color:black;'")
        sb = sb.Replace("<tdcomment>", "font-size:6pt;font-family:arial;")
        sb = sb.Replace("<trfield>", "font-size:8pt;font-family:arial;font-weight:bold;font-style:italic")
        sb = sb.Replace("<tdfield>", "font-size:8pt;font-family:arial;font-weight:bold;font-style:italic")

        ' Returns the finished page. Any token whose data was skipped stays in the string as
        ' written.
        Return sb.ToString

    End Function

#End Region


End Class
