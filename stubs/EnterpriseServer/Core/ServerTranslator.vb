' Stand-in for the product's server: its translator, reading the Translation table.
Imports EnterpriseCommon.Core

Namespace Core
    ''' <summary>Texts by ObjectID in the chosen language, from Translation (LanguageID, ObjectID, TranslatedText).</summary>
    Public Class ServerTranslator
        Implements ITranslator

        Public Property Language As SupportedLanguage = SupportedLanguage.EN Implements ITranslator.Language

        Private Const SelectTexts As String = "SELECT * FROM Translation WHERE LanguageID = @p0"

        Private Function Load() As DataTable
            Using cn As SqliteConnection = Database.Open()
                Dim dt As DataTable = Database.Query(cn, Nothing, SelectTexts, Language.ToString())
                dt.TableName = "Translation"
                Return dt
            End Using
        End Function

        ''' <summary>Replaces the rows of the DataSet's Translation table (adding the table if it has none).</summary>
        Public Sub Translate(ByVal ds As DataSet) Implements ITranslator.Translate
            If Not ds.Tables.Contains("Translation") Then
                ds.Tables.Add(Load())
                Return
            End If
            Dim dt As DataTable = ds.Tables("Translation")
            dt.Clear()
            Using cn As SqliteConnection = Database.Open(), cmd As SqliteCommand = Database.NewCommand(cn, Nothing, SelectTexts, Language.ToString())
                Database.LoadRows(cmd, dt)
            End Using
        End Sub

        ''' <summary>The text, or the ID itself when there is none.</summary>
        Public Function Translate(ByVal objID As String) As String Implements ITranslator.Translate
            Return Translate(objID, objID)
        End Function

        Public Function Translate(ByVal objID As String, ByVal defValue As String) As String Implements ITranslator.Translate
            Using cn As SqliteConnection = Database.Open()
                Dim dt As DataTable = Database.Query(cn, Nothing, "SELECT TranslatedText FROM Translation WHERE LanguageID = @p0 AND ObjectID = @p1", Language.ToString(), objID)
                If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return defValue
                Return CStr(dt.Rows(0)(0))
            End Using
        End Function

        Public Function TranslateLabel(ByVal labelName As String) As String Implements ITranslator.TranslateLabel
            Return Translate(labelName, labelName)
        End Function

        ''' <summary>A table "Languages" with the LanguageID of every language that has texts.</summary>
        Public Function GetLanguageList() As DataSet Implements ITranslator.GetLanguageList
            Using cn As SqliteConnection = Database.Open()
                Dim dt As DataTable = Database.Query(cn, Nothing, "SELECT DISTINCT LanguageID FROM Translation ORDER BY LanguageID")
                dt.TableName = "Languages"
                Dim ds As New DataSet
                ds.Tables.Add(dt)
                Return ds
            End Using
        End Function
    End Class
End Namespace
