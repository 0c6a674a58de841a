Option Compare Text
Option Explicit On
''' <summary>
''' Stores posted form fields as parallel 1-based arrays of keys and values. FileUpload fills it
''' with one Add and one Increment per field.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("UploadFormDetails_NET.UploadFormDetails")> _
Public Class UploadFormDetails
    '  --- PRIVATE ---
    Private plCount As Integer
    ''' <summary>
    ''' Slot 0 is never used, and slot 1 is preallocated. The first Add fills slot 1; each later Add
    ''' grows both arrays by one with ReDim Preserve.
    ''' </summary>
    Private psKeys(1) As String
    Private psItems(1) As String
    Private pbInitialized As Boolean
    ' --- PUBLIC PROPERTIES ---
    Public ReadOnly Property Count() As Integer
        Get
            Return plCount
        End Get
    End Property
    ''' <summary>
    ''' An index below 1 raises error 9. An index past the last slot returns "". Before any Add,
    ''' Key(1) returns the empty preallocated slot.
    ''' </summary>
    Public Function Key(ByVal Index As Integer) As String
        If Index < 1 Then
            Key = ""
            Err.Raise(9)
        ElseIf Index > UBound(psKeys) Then
            Key = ""
        Else
            Key = psKeys(Index)
        End If
    End Function
    Public Function Item(ByVal Index As Integer) As String
        If Index < 1 Then
            Item = ""
            Err.Raise(9)
        ElseIf Index > UBound(psItems) Then
            Item = ""
        Else
            Item = psItems(Index)
        End If
    End Function
    ' - INTERNAL METHODS -
    Friend Sub Increment()
        ' Count changes only here, so it matches the number of stored fields only when every Add
        ' is paired with an Increment.
        plCount = plCount + 1
    End Sub
    Friend Sub Add(ByVal sKey As String, ByVal sItem As String)

        If pbInitialized = False Then
            psKeys(1) = sKey
            psItems(1) = sItem
            pbInitialized = True
        Else
            Dim lCount As Integer
            lCount = UBound(psKeys) + 1

            ReDim Preserve psKeys(lCount)
            ReDim Preserve psItems(lCount)

            psKeys(lCount) = sKey
            psItems(lCount) = sItem
        End If
    End Sub
    ''' <summary>
    ''' Returns the first index whose key equals sKey, case-insensitively because of Option Compare
    ''' Text, or 0 when there is none.
    ''' </summary>
    Friend Function FindKeyIndex(ByRef sKey As String) As Integer
        Dim lCount As Integer
        Dim lUbound As Integer
        lUbound = UBound(psItems)
        For lCount = 1 To lUbound
            If psKeys(lCount) = sKey Then
                FindKeyIndex = lCount
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces the value at the given index; the key stored there is left as it was.
    ''' </summary>
    Friend Sub SetItem(ByRef iIndex As Integer, ByRef sItem As String)
        psItems(iIndex) = sItem
    End Sub
End Class
