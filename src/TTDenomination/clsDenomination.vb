' Looks up the CyID values linked to a unique ID through the SAM_sGetCyID stored procedure and
' returns them as a status-and-value string array. A private helper stamps transaction details on
' every row of a DataSet and returns it in objTdll's attribute-style XML format. The two functions
' share no data, and both rethrow any error unchanged.
Imports System.Data
Imports System.Data.SqlClient

Namespace TTDenomination
Public Class clsDenomination

    Inherits MarshalByRefObject
#Region "Declarations"

    Dim objTdll As New RALVOTRO.FRW.TTDeveloper.StrManip
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim DSObj As DataSet
    Dim colPmName, colParam As Collection
    Dim intResult As Integer
    ''' <summary>
    ''' Three slots: index 0 is the status ("-1" when any CyID was found, else "0") and index 1
    ''' holds the joined IDs.
    ''' </summary>
    Dim StrRtn(2) As String
#End Region
#Region "Public functions"
    Public Function FnGetCyID(ByVal strUnqID As String) As String()
        Try
            Dim DS As New DataSet
            Dim intCnt As Integer
            Dim strCyID As String = ""
            ' StrRtn is a class field: each call gives it a new array, so an earlier caller's
            ' result stays as it was, and the status starts as "0" before the lookup runs.
            ReDim StrRtn(2)
            StrRtn(0) = "0"
            'Get Common Values 
            ' NO Audit here
            With objTxn
                DS = .FuncSPRtnDS(strUnqID, "SAM_sGetCyID")
            End With
            ' Rows with CyID "A", "B", "C" give "A,B,C". With no rows or no tables, strCyID stays
            ' "", so the status stays "0" and index 1 stays Nothing.
            If DS.Tables.Count > 0 Then
                For intCnt = 0 To DS.Tables(0).Rows.Count - 1
                    ' A comma is added after every row except the last, so the list has no
                    ' trailing comma.
                    If intCnt <> DS.Tables(0).Rows.Count - 1 Then
                        strCyID += DS.Tables(0).Rows(intCnt)("CyID") + ","
                    Else
                        strCyID += DS.Tables(0).Rows(intCnt)("CyID")
                    End If
                Next
            End If

            If strCyID <> "" Then
                StrRtn(0) = "-1"
                StrRtn(1) = strCyID
            End If

            FnGetCyID = StrRtn

        Catch
            Throw
        End Try
    End Function

#End Region
#Region "Private function"
    Private Function FnAddToDS(ByVal TxnID As String, _
                           ByVal Purpose As String, _
                           ByVal CrtdBy As String, _
                           ByVal CrtdDt As String, _
                           ByVal OprBrID As String, _
                           ByVal BusnDt As String, ByVal DSet As DataSet) As String
        Try

            ' Tables(0) must exist and must not already have these columns, because Columns.Add
            ' throws on a duplicate name.
            DSet.Tables(0).Columns.Add("TxnID")
            DSet.Tables(0).Columns.Add("Purp")
            DSet.Tables(0).Columns.Add("CrtdDt")
            DSet.Tables(0).Columns.Add("CrtdBy")
            DSet.Tables(0).Columns.Add("OprBrID")
            DSet.Tables(0).Columns.Add("BusnDt")

            Dim intCnt As Integer
            For intCnt = 0 To DSet.Tables(0).Rows.Count - 1
                ' Val keeps only the leading numeric part, so "12abc" is stored as 12 and a
                ' non-numeric ID is stored as 0.
                DSet.Tables(0).Rows(intCnt)("TxnID") = Val(TxnID)
                DSet.Tables(0).Rows(intCnt)("Purp") = Purpose
                DSet.Tables(0).Rows(intCnt)("CrtdDt") = CrtdDt
                DSet.Tables(0).Rows(intCnt)("CrtdBy") = CrtdBy
                DSet.Tables(0).Rows(intCnt)("OprBrID") = OprBrID
                DSet.Tables(0).Rows(intCnt)("BusnDt") = BusnDt
            Next
            Return objTdll.FnXMLInAttrFrmt(DSet)
        Catch
            Throw
        End Try
    End Function

#End Region
End Class
End Namespace
