Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String = ""
    End Class

    Public Class pRoMiSeLanguage

        ' The texts of a form's section in one language, each at the position of its Index
        ' (an index the file lacks stays an empty text); textIndex -1 takes every index.
        Public Shared Function ListLangInfo(ByVal formID As Integer, ByVal sectionID As Integer, ByVal textIndex As Integer, ByVal langID As Integer, ByVal xmlPath As String) As List(Of Language_Data)
            Dim list As New List(Of Language_Data)
            Dim texts = From t In XDocument.Load(xmlPath)...<Text>
                        Where CInt(t.Parent.@ID) = sectionID AndAlso CInt(t.Parent.Parent.@ID) = formID AndAlso
                              CInt(t.Parent.Parent.Parent.@ID) = langID AndAlso (textIndex = -1 OrElse CInt(t.@Index) = textIndex)
                        Order By CInt(t.@Index)
            For Each t In texts
                While list.Count < CInt(t.@Index)
                    list.Add(New Language_Data)
                End While
                list.Add(New Language_Data With {.Lang = t.Value})
            Next
            Return list
        End Function
    End Class

End Namespace
