' Records the functional limitations chosen for a visit as rows in phys_exam_function_limits.
' CreateFunctionalLimits filters and splits each submitted entry and passes its leading item id to
' InsertFunctional, which checks it and writes one row per id.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing
Public Class FunctionalLimits

#Region "ANSWERS ARE STORED AS <XML ITEM ID>__<ANSWER_ID>__<ONSET DATE>  AND SPLIT WITH THE DEFINED DELIMITER __"

    Public Function CreateFunctionalLimits(ByVal PatientId As Integer, _
                                           ByVal CaseId As Integer, _
                                           ByVal VisitId As Integer, _
                                           ByRef Functionals As PatientWebService.FunctionalLimitations, _
                                           ByRef MessageOut As String) As Boolean

        Dim aArray() As String
        ' A string assigned to a Char array becomes its characters, so this holds two underscores
        ' and Split cuts at each single underscore. "57__3" gives "57" and "3" once
        ' RemoveEmptyEntries drops the empty piece between them.
        Dim xDelimitChar() As Char = "__"

        If Not Functionals.FunctionalIDs Is Nothing Then

            For Each Item In Functionals.FunctionalIDs
                ' Placeholder entries "-1" and "null" are skipped before splitting.
                If Item = "-1" Or Item = "null" Then 'skip version sent from data collection app - modality ID is not set  
                    Continue For
                Else
                    'parse answer(s)
                    aArray = Item.Split(xDelimitChar, System.StringSplitOptions.RemoveEmptyEntries)
                    ' The first piece, the item id, is the one stored. An empty item throws
                    ' IndexOutOfRangeException out of this method.
                    Dim FunctionalID As String = aArray(0)
                    InsertFunctional(PatientId, VisitId, FunctionalID)
                End If
            Next

        End If

        ' Entries that fail the checks in InsertFunctional are dropped without any message.
        Return True

    End Function

#End Region

    Private Sub InsertFunctional(ByVal PatientId As Integer, _
                                 ByVal VisitId As Integer, _
                                  ByVal FunctionItemId As String)

        ' Catches "-1" arriving as the first piece of a split entry such as "-1__2", which the
        ' check on the whole entry misses.
        If FunctionItemId = "-1" Then Return

        Dim nFunctionItemId As Integer
        ' Non-numeric ids are dropped, so only a parsed integer reaches the SQL text.
        If Not Integer.TryParse(FunctionItemId, nFunctionItemId) Then Return

        Dim sSql As String


        sSql = " insert into phys_exam_function_limits (visit_id, functional_item_id, row_version, create_dt) " _
          & "values ( " _
          & VisitId.ToString & ", " _
          & nFunctionItemId.ToString & ", 1, dbo.offsetdate(" _
          & melralin.solutions.globals.swglobals.gTimeOffset.ToString & ") ) "


        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, System.Data.CommandType.Text, sSql)


    End Sub

End Class
