' Stand-in for the mail server's administration API (see README): how its records are kept.

Namespace CylaTia.Administration

    ''' <summary>
    ''' Records of one kind live one a line, fields separated by tabs, in &lt;kind&gt;.tsv in the
    ''' directory named by the registry value "Configuration Directory". The file is read on each
    ''' call and written back on each change.
    ''' The caller sets the fields, then a lookup returns 1 and fills every field from the first
    ''' record that matches, or returns 0; a field set to "" (or Nothing) or -1 matches anything,
    ''' and text matches ignoring case. The next lookup goes on after the record last returned.
    ''' </summary>
    Public MustInherit Class Record
        Implements IDisposable

        Private iLastFound As Integer = -1

        Friend ReadOnly Kind As String
        ''' <summary>How many leading fields identify a record.</summary>
        Friend ReadOnly KeyCount As Integer
        Friend MustOverride Property Fields As String()

        Protected Sub New(ByVal Kind As String, ByVal KeyCount As Integer)
            Me.Kind = Kind
            Me.KeyCount = KeyCount
        End Sub

        Friend Shared Function FilePath(ByVal Kind As String) As String
            Return IO.Path.Combine(modConfig.GetMailConfigDirectory(""), Kind & ".tsv")
        End Function

        Friend Shared Function Load(ByVal Kind As String) As List(Of String())
            Dim oRows As New List(Of String())
            Dim sPath As String = FilePath(Kind)
            If IO.File.Exists(sPath) Then
                For Each sLine As String In IO.File.ReadAllLines(sPath)
                    If sLine.Length > 0 Then oRows.Add(sLine.Split(CChar(vbTab)))
                Next
            End If
            Return oRows
        End Function

        Friend Shared Sub Save(ByVal Kind As String, ByVal Rows As List(Of String()))
            IO.File.WriteAllLines(FilePath(Kind), Rows.ConvertAll(Function(r) String.Join(vbTab, r)))
        End Sub

        ''' <summary>The field at Index, or "" when the line is shorter.</summary>
        Friend Shared Function Col(ByVal Row As String(), ByVal Index As Integer) As String
            Return If(Index < Row.Length, Row(Index), "")
        End Function

        Friend Shared Function SameText(ByVal A As String, ByVal B As String) As Boolean
            Return String.Equals(If(A, ""), If(B, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function RemoveRows(ByVal Kind As String, ByVal Match As Predicate(Of String())) As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim iRemoved As Integer = oRows.RemoveAll(Match)
            If iRemoved > 0 Then Save(Kind, oRows)
            Return iRemoved
        End Function

        Private Shared Function Matches(ByVal Row As String(), ByVal Criteria As String()) As Boolean
            For i As Integer = 0 To Criteria.Length - 1
                If Not String.IsNullOrEmpty(Criteria(i)) AndAlso Criteria(i) <> "-1" AndAlso Not SameText(Col(Row, i), Criteria(i)) Then Return False
            Next
            Return True
        End Function

        Private Function IndexOfMatch(ByVal Rows As List(Of String()), ByVal Start As Integer) As Integer
            Dim oCriteria As String() = Fields
            For i As Integer = Start To Rows.Count - 1
                If Matches(Rows(i), oCriteria) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Finds from the first record, or after the one last returned.</summary>
        Friend Function Find(ByVal FromStart As Boolean) As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim i As Integer = IndexOfMatch(oRows, If(FromStart, 0, iLastFound + 1))
            If i < 0 Then Return 0
            iLastFound = i
            Fields = oRows(i)
            Return 1
        End Function

        ''' <summary>1, or 0 when a record with the same key exists already.</summary>
        Friend Function AddRecord() As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim oNew As String() = Fields
            If oRows.Exists(Function(r) SameKey(r, oNew)) Then Return 0
            oRows.Add(oNew)
            Save(Kind, oRows)
            Return 1
        End Function

        Friend Function SameKey(ByVal Row As String(), ByVal Other As String()) As Boolean
            For i As Integer = 0 To KeyCount - 1
                If Not SameText(Col(Row, i), Col(Other, i)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Replaces the first record that the fields find with what Change makes of it, or removes
        ''' it when Change gives Nothing: 1, or 0 when none is found.
        ''' </summary>
        Friend Function ReplaceMatch(ByVal Change As Func(Of String(), String())) As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim i As Integer = IndexOfMatch(oRows, 0)
            If i < 0 Then Return 0
            Dim oNew As String() = Change(oRows(i))
            If oNew Is Nothing Then oRows.RemoveAt(i) Else oRows(i) = oNew
            Save(Kind, oRows)
            Return 1
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
