' Handle looks up the address source for a row's ShipToID and copies eight address fields into the
' row's Shipping columns inside one BeginEdit/EndEdit pair. Both branches search a data view's
' table using a clone of the session filters with the customer key added. Both return with no
' change when no row matches, and a null or empty ShipToID does nothing.
Option Strict On

Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Namespace Handlers
''' <summary>
''' Copies the customer's own address into the shipping fields when ShipToID is "same", in any
''' letter case, and the customer's ship-to location's address for any other ShipToID.
''' </summary>
<FieldHandlerAttribute("ShipTo")>
Public Class ShipToHandler
    Inherits FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ShipToID"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        Dim view As DataView
        Dim criteria As FilterSet
        Dim elems() As DataRow

        If Not IsDBNull(row("ShipToID")) Then
            ' Lookup the ship to here..

            If row("ShipToID").ToString.ToLower = "same" Then
                ' "same" reads the customer's own record, found by CustomerID alone.
                view = BusinessObject.GetDataView(row, "CustomerInformation")
                criteria = BusinessObject.DataPump.SessionFilters.Clone()
                criteria.Add("CustomerID", row("CustomerID"))

                elems = view.Table.Select(criteria.ToSqlFilter)
                If elems Is Nothing OrElse elems.Length = 0 Then
                    Return
                End If

                ' More than one match is reported by the assertion; the first row is still used.
                Diag.Assert(elems.Length = 1, "too many rows selected using primary key criteria")
                row.BeginEdit()
                ' Customer columns carry a Customer prefix, so they are mapped one by one.
                row("ShippingName") = elems(0)("CustomerName")
                row("ShippingAddress1") = elems(0)("CustomerAddress1")
                row("ShippingAddress2") = elems(0)("CustomerAddress2")
                row("ShippingAddress3") = elems(0)("CustomerAddress3")
                row("ShippingCity") = elems(0)("CustomerCity")
                row("ShippingState") = elems(0)("CustomerState")
                row("ShippingZip") = elems(0)("CustomerZip")
                row("ShippingCountry") = elems(0)("CustomerCountry")
                row.EndEdit()
            ElseIf row("ShipToID").ToString.ToLower <> "" Then

                ' Any other non-empty ID looks up a ship-to location by both CustomerID and
                ' ShipToID.
                view = BusinessObject.GetDataView(row, "CustomerShipToLocations")
                criteria = BusinessObject.DataPump.SessionFilters.Clone()
                criteria.Add("CustomerID", row("CustomerID"))
                criteria.Add("ShipToID", row("ShipToID"))

                elems = view.Table.Select(criteria.ToSqlFilter)
                If elems Is Nothing OrElse elems.Length = 0 Then
                    Return
                End If

                Diag.Assert(elems.Length = 1, "too many rows selected using primary key criteria")
                row.BeginEdit()
                ' Location columns end with the same suffixes as the shipping columns, so the
                ' names are built; for example, "City" copies ShipToCity into ShippingCity.
                For Each part As String In New String() {"Name", "Address1", "Address2", "Address3", "City", "State", "Zip", "Country"}
                    row("Shipping" & part) = elems(0)("ShipTo" & part)
                Next
                row.EndEdit()
            End If
        End If
    End Sub

End Class

End Namespace
