Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Validators

    ''' <summary>A customer (payee); the caller cleans each value, so the setters only trim and fit them.</summary>
    Public Class CustomersValidator
        Inherits ValidatorBase

        Private ReadOnly customer As New Customer

        Public Sub setName(value As String)
            customer.CustName = Fit(value, 255)
        End Sub

        Public Sub setAddress1(value As String)
            customer.Address1 = Fit(value, 255)
        End Sub

        Public Sub setAddress2(value As String)
            customer.Address2 = Fit(value, 255)
        End Sub

        Public Sub setCity(value As String)
            customer.City = Fit(value, 100)
        End Sub

        Public Sub setState(value As String)
            customer.State = Fit(value, 50)
        End Sub

        Public Sub setZip(value As String)
            customer.Zip = Fit(value, 20)
        End Sub

        Public Sub setPhone(value As String)
            customer.Phone = Fit(value, 30)
        End Sub

        Public Sub setFax(value As String)
            customer.Fax = Fit(value, 30)
        End Sub

        Public Sub setEMail(value As String)
            customer.Email = Fit(value, 255)
        End Sub

        Public Sub setContact(value As String)
            customer.Contact = Fit(value, 255)
        End Sub

        ''' <summary>A yes flag: "1", "-1", "True", "Y", "Yes" (any case); anything else is no.</summary>
        Public Sub setCredit(value As String)
            customer.Credit = IsYes(value)
        End Sub

        Public Sub setDebit(value As String)
            customer.Debit = IsYes(value)
        End Sub

        Public Sub setExternalID(value As String)
            customer.ExternalID = Fit(value, 100)
        End Sub

        ''' <summary>
        ''' Returns the customer. A customer without a name cannot be stored: that is logged and
        ''' thrown, so the caller logs the row as failed and goes on with the next.
        ''' </summary>
        Public Function Validate(con As SqlConnection, logs As List(Of ConversionLog)) As Customer
            If String.IsNullOrEmpty(customer.CustName) Then
                AddLog(logs, New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Customers.ToString()},
                       "Name", String.Empty, String.Empty, "required value is empty, customer not stored")
                Throw New InvalidOperationException("The customer has no name.")
            End If
            Return customer
        End Function

        Private Shared Function IsYes(value As String) As Boolean
            Return {"1", "-1", "TRUE", "Y", "YES"}.Contains(Trim(value & String.Empty).ToUpperInvariant())
        End Function
    End Class

End Namespace
