' Loads document categories and their keyword lists from the database, mapping rows to Category
' and Word by column name and grouping the words by category ID.
Imports TORTERIO.XMLStructure

Public Class Category
    Public Property CategoryID As Integer
    Public Property Category As String
    Public Property IsSysCat As Boolean
End Class

Public Class Word
    Public Property CategoryID As Integer
    Public Property WID As Integer
    Public Property Word As String
End Class

Public Class DokumenteHinzufuegen
    Public Property Categories As List(Of Category)
    Public Property Words As Dictionary(Of Integer, List(Of Word))

    Public Sub LoadData(ds As TORTERIODataSource)
        ' IsSysCat is computed in SQL: IDs below 100 give False, and 100 and above give True.
        Dim qc As String = "SELECT *, case when categoryid < 100 then convert(bit,0) else convert(bit,1) end IsSysCat FROM T_DOC_CAT ORDER BY SORTIERUNG,CATEGORY"
        Dim tblCat As DataTable = ds.RunQuery(qc)
        Me.Categories = DataUtils.DataTableToList(Of Category)(tblCat)

        Dim qw As String = "SELECT * FROM T_DOC_WORDTOCAT ORDER BY CategoryId, WORD"
        Dim tblWord As DataTable = ds.RunQuery(qw)
        Dim words As List(Of Word) = DataUtils.DataTableToList(Of Word)(tblWord)

        ' Each category ID maps to its words in alphabetical order, as sorted by the query.
        Me.Words = DataUtils.GroupListByProperty(Of Word, Integer)(words, "CategoryID")
    End Sub
End Class
