Imports EnterpriseClient.Core


Namespace Core

    ''' <summary>
    ''' Provides default implementation of IObjectExtender.
    ''' Does nothing, except makes all Boolean fields Not Null by default.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DefaultObjectExtender
        Implements IObjectExtender

        ''' <summary>
        ''' By default returns False.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property AppliesToList() As Boolean Implements IObjectExtender.AppliesToList
            Get
                ' Together with AppliesToDetail, this default extender targets detail forms only.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' By default returns True.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property AppliesToDetail() As Boolean Implements IObjectExtender.AppliesToDetail
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' By default does nothing.
        ''' </summary>
        ''' <param name="businessObject"></param>
        ''' <remarks></remarks>
        Public Overridable Sub Filling(ByVal businessObject As IBusinessObject) Implements IObjectExtender.Filling
        End Sub

        ''' <summary>
        ''' Makes all non-null by default boolean fields not Null by default and not Null.
        ''' </summary>
        ''' <param name="businessObject"></param>
        ''' <remarks></remarks>
        Public Overridable Sub Filled(ByVal businessObject As IBusinessObject) Implements IObjectExtender.Filled

            For Each dt As DataTable In businessObject.DataSet.Tables
                Dim boolCols As New List(Of DataColumn)
                For Each dc As DataColumn In dt.Columns
                    If dc.DataType Is GetType(Boolean) Then
                        boolCols.Add(dc)
                        ' Only a missing default is replaced; a column whose explicit default is
                        ' True keeps it.
                        If IsDBNull(dc.DefaultValue) OrElse dc.DefaultValue Is Nothing Then
                            dc.DefaultValue = False
                        End If
                    End If
                Next
                ' Null values already loaded into boolean columns become False as well.
                For Each dr As DataRow In dt.Rows
                    For Each dc As DataColumn In boolCols
                        If IsDBNull(dr(dc)) Then
                            dr(dc) = False
                        End If
                    Next
                Next
            Next
            ' Marks the replaced values as unchanged so they are not treated as user edits. This
            ' accepts every pending change in the DataSet, not only these.
            businessObject.DataSet.AcceptChanges()
        End Sub
    End Class
End Namespace
