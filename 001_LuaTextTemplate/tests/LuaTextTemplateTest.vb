Imports Xunit

''' <summary>
''' One class, so the tests run one at a time through the Shared interpreter.
''' </summary>
Public Class LuaTextTemplateTest
    ''' <summary>
    ''' Joins the lines with CRLF, requires SetTemplate to succeed, and returns Generate's output,
    ''' which the error test expects to be Nothing when rendering fails.
    ''' </summary>
    Private Function Render(ByVal ltt As LuaTextTemplate.LuaTextTemplate, ByVal ParamArray lines As String()) As String
        Assert.True(ltt.SetTemplate(String.Join(vbCrLf, lines)))
        Return ltt.Generate()
    End Function

    <Fact>
    Public Sub RendersTemplateWithLuaParam()
        Dim ltt As New LuaTextTemplate.LuaTextTemplate()
        Assert.True(ltt.SetLuaParam("name = 'World'" + vbCrLf + "n = 2"))

        ' Lines holding #{...} run as Lua statements, ${...} inserts a value, and a backslash
        ' after $ or # keeps the braces literal.
        Dim result As String = Render(ltt, "Hello ${name}!", "#{for i = 1, n do}", "- ${i}", "#{end}", "$\{x} #\{y}")

        ' Each output line ends with CRLF, including the last, while the #{for} and #{end} lines
        ' add nothing; with n = 2 the loop gives two lines.
        Assert.Equal("Hello World!" + vbCrLf + "- 1" + vbCrLf + "- 2" + vbCrLf + "${x} #{y}" + vbCrLf, result)
    End Sub

    <Fact>
    Public Sub RendersDotNetCollectionsFromSetParam()
        Dim ltt As New LuaTextTemplate.LuaTextTemplate()
        Dim param As New Dictionary(Of String, Object) From {
            {"title", "List"},
            {"arr", New String() {"a", "b"}},
            {"nums", New List(Of Integer) From {1, 2, 3}}}
        Assert.True(ltt.SetParam(param))

        ' enum walks .NET arrays and lists, and join uses a comma unless a separator is given.
        Dim result As String = Render(ltt, "${title}", "#{for v in enum(arr) do}", "${v}", "#{end}", "#{for v in enum(nums) do}${v};#{end}", "${join(nums)} ${join(arr, '|')}")

        ' A line that holds a #{...} directive adds no line break of its own, so "1;2;3;" runs
        ' straight into the next line's "1,2,3 a|b".
        Assert.Equal("List" + vbCrLf + "a" + vbCrLf + "b" + vbCrLf + "1;2;3;1,2,3 a|b" + vbCrLf, result)
    End Sub

    <Fact>
    Public Sub ReportsErrorsWithNumberedSource()
        Dim ltt As New LuaTextTemplate.LuaTextTemplate()

        Assert.Null(Render(ltt, "${undefinedFunction()}"))
        Assert.Contains("undefinedFunction", ltt.ErrorMessage)
        Assert.Contains("Lua Source:" + vbCrLf + "  1 : RenderText(1, ", ltt.ErrorMessage)

        Assert.Null(Render(ltt, "#{for v in enum(nil) do}", "#{end}"))
        Assert.Contains("enum parameter can not be nil.", ltt.ErrorMessage)

        ' A syntax error makes SetLuaParam return False, and the parameter source is listed with
        ' line numbers.
        Assert.False(ltt.SetLuaParam("a = 1" + vbCrLf + "b = = 2"))
        Assert.Contains("Param Source:" + vbCrLf + "  1 : a = 1" + vbCrLf + "  2 : b = = 2", ltt.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ForgetsNamesOfThePreviousParameterSet()
        Dim ltt As New LuaTextTemplate.LuaTextTemplate()
        Assert.True(ltt.SetLuaParam("first = 1"))
        Assert.True(ltt.SetLuaParam("second = 2"))

        ' A second SetLuaParam drops the first one's names, so first reads as nil.
        Assert.Equal("nil 2" + vbCrLf, Render(ltt, "${tostring(first)} ${second}"))

        Assert.True(ltt.SetParam(New Dictionary(Of String, Object) From {{"third", 3}}))
        Assert.True(ltt.SetParam(New Dictionary(Of String, Object) From {{"fourth", 4}}))
        ' SetParam also replaces the earlier set, so third is nil.
        Assert.Equal("nil 4" + vbCrLf, Render(ltt, "${tostring(third)} ${fourth}"))
    End Sub
End Class
