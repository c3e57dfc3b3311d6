' Generic helpers that map DataTable rows onto objects by reflection, group objects by a property
' value, substitute defaults for DBNull and run an authorization stored procedure.
Imports TORTERIO.XMLStructure
Imports System.Reflection
Imports System.Data.Common


Public Class DataUtils
    Public Shared Function DataTableToList(Of T As New)(table As DataTable) As List(Of T)
        ' Stays Nothing for a null table, while an empty table yields an empty list.
        Dim list As List(Of T) = Nothing
        If table IsNot Nothing Then
            list = New List(Of T)
            If table.Rows.Count > 0 Then
                Dim members As PropertyInfo() = GetType(T).GetProperties

                For Each row In table.Rows
                    Dim obj As New T
                    For Each member In members
                        ' Matches each public property to the column of the same name, so a
                        ' property without such a column makes the row lookup throw.
                        member.SetValue(obj, row(member.Name))
                    Next
                    list.Add(obj)
                Next
            End If
        End If
        Return list
    End Function

    Public Shared Function GroupListByProperty(Of ClassType, PropertyType)(list As List(Of ClassType), propertyName As String) As Dictionary(Of PropertyType, List(Of ClassType))
        Dim res As New Dictionary(Of PropertyType, List(Of ClassType))
        Dim property_ As PropertyInfo = GetType(ClassType).GetProperty(propertyName)

        For Each item In list
            ' Groups keep the order of the input list; the property must exist on ClassType and
            ' its value must convert to PropertyType.
            Dim key As PropertyType = CType(property_.GetValue(item), PropertyType)
            If Not res.ContainsKey(key) Then
                res.Add(key, New List(Of ClassType))
            End If
            res(key).Add(item)
        Next

        Return res
    End Function

    Public Shared Function DBNullToDefault(value As Object, defaultValue As Object) As Object
        Dim res As Object = defaultValue
        If Not IsDBNull(value) Then
            res = value
        End If
        Return res
    End Function

    Public Shared Function GetIsAuthFromProcedure(ds As TORTERIODataSource, procedure As String, logonname As String, pnr As String) As DataTable
        Dim params As New List(Of DbParameter)
        ' Passes pnr and logonname as @pnr and @logonname and returns the procedure's result table
        ' unchanged.
        params.Add(ds.GetNewParameter("@pnr", pnr))
        params.Add(ds.GetNewParameter("@logonname", logonname))
        Return ds.ExcecuteProcedureQuery(procedure, params.ToArray)
    End Function
End Class
