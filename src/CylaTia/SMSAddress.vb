Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports WebAdmin.ContactOperations
Imports CylaTia.Administration


Namespace CylaTia
''' <summary>
''' Pairs an SMTP address with an SMS number as an AddressMap record, whose source is
''' "[SMTP:address]" and destination is "[SMS:number]". Create, Edit and Remove read the instance's
''' Address (Remove also Number), so these fields must be set before calling them.
''' </summary>
Public Class SMSAddress

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Read by RemoveSMSAddress. GetSMSAddressDetails takes the number as an argument and does not
    ''' set this field.
    ''' </summary>
    Public Number As String
    ''' <summary>
    ''' Bare SMTP address without brackets; GetSMSAddressDetails both reads it as a filter and
    ''' overwrites it with the stored address.
    ''' </summary>
    Public Address As String
    ''' <summary>
    ''' Source and Destination receive the full bracketed forms after a successful lookup.
    ''' </summary>
    Public Source As String
    Public Destination As String


    ''' <summary>
    ''' Retrieve details of an SMS Address
    ''' </summary>
    Public Function GetSMSAddressDetails(ByVal Account As String, ByVal scope As String, ByVal Number As String) As Integer

        ' Zero means not found. Exceptions are swallowed, so a failure that occurs before the
        ' lookup returns also yields 0.
        Dim iResult As Integer = 0


        Try

            Using oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()

                oAddressMap.Account = Account
                oAddressMap.Scope = scope
                oAddressMap.DestinationAddress = "[SMS:" & Number & "]"
                oAddressMap.SourceAddress = ""
                ' When Address is already set, the lookup also matches on that source; otherwise
                ' only the SMS destination is given.
                If Len(Me.Address) > 0 Then
                    oAddressMap.SourceAddress = "[SMTP:" & Me.Address & "]"
                End If

                oAddressMap.Host = ""

                iResult = oAddressMap.GetAddressMap
                ' Any non-zero result counts as found, and the stored values are read back from
                ' the map object.
                If iResult <> 0 Then
                    Me.Source = oAddressMap.SourceAddress
                    Me.Destination = oAddressMap.DestinationAddress


                    Me.Address = ExtractAddressSection(oAddressMap.SourceAddress, "SMTP")


                End If
            End Using
        Catch ex As Exception
        End Try


        Return iResult

    End Function

    ''' <summary>
    ''' Looks up by source address only, with the destination left blank, and reports True for any
    ''' non-zero result. Exceptions propagate to the caller.
    ''' </summary>
    Public Function SMSAddressExists(ByVal Account As String, ByVal scope As String, ByVal Address As String) As Boolean
        Dim iResult As Integer = 0

        Using oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()
            Dim sSourceAddress As String = "[SMTP:" & Address & "]"

            oAddressMap.Account = Account
            oAddressMap.Scope = scope
            oAddressMap.DestinationAddress = ""
            oAddressMap.SourceAddress = sSourceAddress
            oAddressMap.Host = ""

            iResult = oAddressMap.GetAddressMap()
        End Using

        Return (iResult <> 0)
    End Function

    ''' <summary>
    ''' Takes the SMTP side from the instance's Address field, not from an argument, and returns
    ''' AddAddressMap's result. The Finally block disposes the map even when an exception
    ''' propagates.
    ''' </summary>
    Public Function CreateSMSAddress(ByVal Account As String, ByVal scope As String, ByVal Number As String) As Integer

    
        Dim iResult As Integer
        Dim oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()

        Try

            Dim sSourceAddress As String = "[SMTP:" & Address & "]"
            Dim sDestinationAddress As String = "[SMS:" & Number & "]"

            oAddressMap.DestinationAddress = sDestinationAddress
            oAddressMap.SourceAddress = sSourceAddress
            oAddressMap.Account = Account
            oAddressMap.Scope = scope
            oAddressMap.Host = ""

            iResult = oAddressMap.AddAddressMap()

        Finally
            If oAddressMap IsNot Nothing Then
                oAddressMap.Dispose()
            End If

        End Try

        Return iResult

    End Function

    ''' <summary>
    ''' The map's properties are filled from the Source and Destination arguments, with Scope blank.
    ''' The explicit EditAddressMap arguments instead carry the instance's Address, the Number
    ''' argument, the Scope argument and -1.
    ''' </summary>
    Public Function EditSMSAddressDetails(ByVal Account As String, ByVal Source As String, ByVal Destination As String, ByVal Scope As String, ByVal Number As String) As Integer
        Dim iResult As Integer = 0
        Dim sSourceAddress As String = "[SMTP:" & Address & "]"
        Dim sDestinationAddress As String = "[SMS:" & Number & "]"


        Using oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()

            With oAddressMap
                .Account = Account
                .Scope = ""
                .DestinationAddress = "[SMS:" & Destination & "]"
                .SourceAddress = "[SMTP:" & Source & "]"
            End With

            iResult = oAddressMap.EditAddressMap(Account, sSourceAddress, sDestinationAddress, Scope, -1)
        End Using
        Return iResult

    End Function

  
    ''' <summary>
    ''' The lookbehind requires "[TYPE:" and the lookahead requires "]", so "[SMS:12345]" with "SMS"
    ''' gives "12345". The greedy .* runs to the last "]" on the line, and no match gives "".
    ''' AddressType is inserted into the pattern as is.
    ''' </summary>
    Private Function ExtractAddressSection(ByVal FullAddress As String, ByVal AddressType As String) As String
        Dim sFinalAddress As String

        Dim Reg As Regex
        Dim m As Match
        Dim sExpression As String

        sExpression = "(?<=\[" & AddressType & ":)(.*)(?=\])"

        Reg = New Regex(sExpression)
        m = Reg.Match(FullAddress)
        sFinalAddress = m.Value

        Return sFinalAddress
    End Function
 

    ''' <summary>
    ''' Builds both sides from the instance's Address and Number fields and sets Status to 1. It
    ''' returns 1 whenever RemoveAddressMap returns, without using that call's own outcome.
    ''' </summary>
    Public Function RemoveSMSAddress(ByVal Account As String, ByVal scope As String) As Integer

        Dim iResult As Integer = 0
        Dim sSourceAddress As String = "[SMTP:" & Address & "]"
        Dim sDestinationAddress As String = "[SMS:" & Number & "]"

        Using oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()
            oAddressMap.Account = Account
            oAddressMap.Scope = scope
            oAddressMap.DestinationAddress = sDestinationAddress
            oAddressMap.SourceAddress = sSourceAddress
            oAddressMap.Host = ""
            oAddressMap.Status = 1

            oAddressMap.RemoveAddressMap(False)
            iResult = 1

        End Using

        Return iResult

    End Function

    ''' <summary>
    ''' Walks every address map for the account and scope and keeps those whose destination holds
    ''' "[SMS:". When Filter is non-empty, it keeps only rows whose number or address contains it.
    ''' </summary>
    Public Function GetFilteredListDataView(ByVal Account As String, ByVal Scope As String, ByVal Filter As String) As System.Data.DataView

        'Create a datatable containing columns for the number, and also 
        'the full sms address, and make it the source for the dataview
        Dim oSMSTable As DataTable = New DataTable("SMSAddresses")
        Dim oColumn As DataColumn
        Dim oRow As DataRow
        Dim bAddRow As Boolean


        With oSMSTable
            oColumn = .Columns.Add("Number", GetType(String))
            oColumn = .Columns.Add("Address", GetType(String))
        End With


        Dim oAddressMap As CylaTia.Administration.AddressMap = New CylaTia.Administration.AddressMap()
        oAddressMap.Account = Account
        oAddressMap.Scope = Scope
        oAddressMap.SourceAddress = ""
        oAddressMap.DestinationAddress = ""

        ' FindFirstAddressMap and FindNextAddressMap return 1 while a record is available. The Do
        ' … Loop While form processes the first record before asking for the next.
        If oAddressMap.FindFirstAddressMap = 1 Then
            Do

                bAddRow = False

                If InStr(1, oAddressMap.DestinationAddress, "[SMS:") > 0 Then

                    Dim sThisNumber As String = Me.ExtractAddressSection(oAddressMap.DestinationAddress, "SMS")
                    Dim sThisAddress As String = Me.ExtractAddressSection(oAddressMap.SourceAddress, "SMTP")
                    ' The Filter match is case-insensitive, and a row is kept if either the number
                    ' or the address contains the filter text.
                    If Len(Filter) > 0 Then
                        If InStr(1, sThisNumber, Filter, CompareMethod.Text) > 0 Then
                            bAddRow = True
                        Else
                            If InStr(1, sThisAddress, Filter, CompareMethod.Text) > 0 Then
                                bAddRow = True
                            End If
                        End If

                    Else
                        bAddRow = True

                    End If

                    If bAddRow = True Then
                        oRow = oSMSTable.NewRow
                        oRow.Item("Number") = sThisNumber
                        oRow.Item("Address") = sThisAddress
                        oSMSTable.Rows.Add(oRow)
                    End If
                End If

                ' After a record is found, the map's properties hold that record's values, so the
                ' search criteria are put back before FindNextAddressMap.
                oAddressMap.Account = Account
                oAddressMap.Scope = Scope
                oAddressMap.SourceAddress = ""
                oAddressMap.DestinationAddress = ""

            Loop While oAddressMap.FindNextAddressMap = 1
        End If

        Dim oTableView As DataView = New DataView(oSMSTable)
        Return oTableView

    End Function

End Class
End Namespace
