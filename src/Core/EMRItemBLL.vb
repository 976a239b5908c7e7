Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class EMRItemBLL

        'The columns that the screen's repeater binds, numbered in the order given: a new row has no period, period type or details.
        Private Const ItemColumns As String = "SELECT ROW_NUMBER() OVER (ORDER BY {0}) AS ""Slno"", i.EDC_DESC AS ""Desc"", i.EDN_SLNO AS ""ItemSlno"", '' AS ""Period"", 0 AS ""PeriodType"", '' AS ""Details"", '' AS ""RepKey"", i.EDC_CONTROLTYPE AS ""EDC_CONTROLTYPE"", i.EDC_CONTROLDATA AS ""EDC_CONTROLDATA"" FROM EMR_ITEMS i "

        Public Function GetEmrFavouriteItems(ByVal ItemType As Integer, ByVal DoCode As String, ByVal Option1 As String, ByVal Option2 As String) As DataTable
            ' Rows are numbered by the favourite order, so Slno follows the doctor's chosen
            ' sequence; only this doctor's favourites of the item type appear.
            Return DBHelper.GetDataTable(String.Format(ItemColumns, "f.EFN_ORDER") & "JOIN EMR_FAVOURITES f ON f.EFN_ITEMSLNO = i.EDN_SLNO WHERE i.EDN_TYPE = @p0 AND f.EFC_DOCODE = @p1 ORDER BY f.EFN_ORDER", ItemType, DoCode)
        End Function

        Public Function GetEmrItems(ByVal ItemType As Integer, ByVal Option1 As String, ByVal Option2 As String, ByVal Option3 As String) As DataTable
            ' With no doctor filter, every item of the type is listed and numbered by its serial,
            ' so Slno 1, 2, 3 follows ascending EDN_SLNO.
            Return DBHelper.GetDataTable(String.Format(ItemColumns, "i.EDN_SLNO") & "WHERE i.EDN_TYPE = @p0 ORDER BY i.EDN_SLNO", ItemType)
        End Function

        ''' <summary>
        ''' Stores each row under one template number: the rows' TemplateSlno, or the next free number when it is 0.
        ''' The page hands the item text, and a keyword made from it, in as SQL literals, with single quotes doubled.
        ''' </summary>
        Public Function SaveEMRTemplate(ByVal Templates As List(Of EMRTemplateDto)) As Boolean
            ' Any failure is logged through GenFunction and reported as False instead of raised,
            ' including an empty list, whose Templates(0) throws.
            Try
                Using con As Npgsql.NpgsqlConnection = DBHelper.Connect(), tran As Npgsql.NpgsqlTransaction = con.BeginTransaction()
                    ' All rows share the first row's number; a 0 there draws a fresh one from the
                    ' EMR_TEMPLATE_SLNO sequence, so rows saved together form one template.
                    Dim Slno As Integer = Templates(0).TemplateSlno
                    If Slno = 0 Then
                        Slno = DBHelper.Command(con, "SELECT nextval('EMR_TEMPLATE_SLNO')").ExecuteScalar()
                    End If
                    For Each t As EMRTemplateDto In Templates
                        ' The texts arrive with single quotes doubled for SQL literals, but here
                        ' they travel as parameters, so the doubling is undone: doesn''t is stored
                        ' as doesn't.
                        DBHelper.Command(con, "INSERT INTO EMR_TEMPLATE (TMN_SLNO, TMC_TYPE, TMC_DESC, TMC_MAINDESC, TMC_KEYWORD, TMC_DOCODE, TMC_STATUS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                         Slno, t.TemplateType, t.TemplateDescription.Replace("''", "'"), t.TemplateMainDesc, t.TemplateKeyWord.Replace("''", "'"), t.TemplateDoCode, t.TemplateStatus).ExecuteNonQuery()
                    Next
                    ' Commit runs only after every insert has succeeded; an exception skips it.
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim objgen As GenFunction = New GenFunction
                objgen.AddToLogFile("Method : SaveEMRTemplate , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The doctor's active templates whose keyword is the word given, in any case.
        ''' </summary>
        Public Function LoadEmrTemplate(ByVal KeyWord As String, ByVal TemplateFor As String, ByVal DoCode As String) As DataTable
            ' Comparing UPPER of both sides makes the keyword match ignore case, so KWABC finds a
            ' template saved as Kwabc; inactive templates and other doctors' templates are
            ' filtered out.
            Return DBHelper.GetDataTable("SELECT TMC_TYPE, TMC_DESC, TMN_SLNO FROM EMR_TEMPLATE WHERE TMC_DOCODE = @p0 AND TMC_STATUS = 'Y' AND UPPER(TMC_KEYWORD) = UPPER(@p1) ORDER BY TMN_SLNO", DoCode, KeyWord)
        End Function

        ''' <summary>
        ''' The complaints or examination entered in a consultation.
        ''' </summary>
        Public Function LoadCompExam(ByVal OpnKey As Long, ByVal ItemType As Integer, ByVal PtNo As String, ByVal DoCode As String, ByVal ItemName As String, ByVal Option1 As String, ByVal Option2 As Integer) As DataTable
            ' Only items of the given type recorded under this consultation key are returned, with
            ' each item's control type and data joined in from EMR_ITEMS.
            Return DBHelper.GetDataTable("SELECT i.EDC_DESC AS DESCRIPTION, c.ECN_ITEMSLNO AS ITEMSLNO, c.ECC_PERIOD AS PERIOD, c.ECN_PERIODTYPE AS PERIODTYPE, c.ECC_REMARKS AS REMARKS, i.EDC_CONTROLTYPE, i.EDC_CONTROLDATA FROM EMR_CONSULTDATA c JOIN EMR_ITEMS i ON i.EDN_SLNO = c.ECN_ITEMSLNO WHERE c.ECN_OPNKEY = @p0 AND i.EDN_TYPE = @p1 ORDER BY c.ECN_ITEMSLNO", OpnKey, ItemType)
        End Function

        Public Function CheckMandatory(ByVal DoCode As String, ByVal ItemType As Integer) As DataTable
            ' Returns every item of the type with its mandatory-complaints column, so the caller
            ' can check each one.
            Return DBHelper.GetDataTable("SELECT EDN_SLNO, EDC_MANDATORYCOMPLAINTS FROM EMR_ITEMS WHERE EDN_TYPE = @p0", ItemType)
        End Function

        Public Function LoadPrevData(ByVal DoCode As String, ByVal ItemSlno As Long) As DataTable
            ' Looks up a single item by serial; an unknown serial gives an empty table.
            Return DBHelper.GetDataTable("SELECT EDN_SLNO, EDC_MANDATORYCOMPLAINTS FROM EMR_ITEMS WHERE EDN_SLNO = @p0", ItemSlno)
        End Function

        Public Function GetEMRPastHistoryColumn(ByVal ItemType As Integer, ByVal RepKey As String) As DataTable
            ' Finds the serials of items of the type that carry the given EDC_REPKEY.
            Return DBHelper.GetDataTable("SELECT EDN_SLNO FROM EMR_ITEMS WHERE EDN_TYPE = @p0 AND EDC_REPKEY = @p1", ItemType, RepKey)
        End Function

    End Class

End Namespace
