' Turns a text template into a Lua chunk and runs it in one interpreter that every instance
' shares, to produce text. Lines containing #{...} blocks emit the block contents as raw Lua. All
' other text, with ${...} expressions spliced in, becomes calls back into RenderText, which
' appends to a shared buffer. Callers construct an instance, call SetTemplate, optionally load
' values with SetParam or SetLuaParam, then call Generate; failures return False or Nothing and
' leave the reason in ErrorMessage. The compiled chunk, last template, buffer and interpreter are
' all Shared, so instances see each other's template and parameters.
Imports System.Text
Imports System.Text.RegularExpressions
Imports LuaInterface
Imports LuaInterface.Exceptions

Public Class LuaTextTemplate : Implements IDisposable
#Region "Const"
    Private Const REG_STAT_TAG_START As String = "#\{"
    Private Const REG_STAT_TAG_END As String = "\}"
    Private Const REG_STAT_ESCAPE_TAG As String = "#\\\{"
    Private Const REG_VAR_TAG_START As String = "\$\{"
    Private Const REG_VAR_TAG_END As String = "\}"
    Private Const REG_VAR_ESCAPE_TAG As String = "\$\\\{"

    ''' <summary>
    ''' Lazy (.+?) ends each tag at its first closing brace, so an expression or statement cannot
    ''' itself contain '}'.
    ''' </summary>
    Private Const REG_VAR As String = "\$\{(.+?)\}"
    Private Const REG_STAT As String = "#\{(.+?)\}"

    Private Const FUNC_RENDER_TEXT As String = "RenderText"

    ''' <summary>
    ''' Builds a new globals table that falls back to _G for reads and makes it the running thread's
    ''' environment, so later global assignments land in it while enum, join and library functions
    ''' stay reachable.
    ''' </summary>
    Private Const CODE_RESET_ENV As String = "local newgt = {}" + vbCrLf + _
                                     "setmetatable(newgt, {__index = _G})" + vbCrLf + _
                                     "setfenv(0, newgt)"

    ''' <summary>
    ''' Returns an iterator for a generic for loop: Lua tables are walked from 1 to #collection,
    ''' .NET arrays from 0 to Length-1, and other objects through GetEnumerator; returning nil at
    ''' the end stops the loop.
    ''' </summary>
    Private Const CODE_ENUM As String = "function enum(collection)" + vbCrLf + _
                     "    if collection == nil then error('enum parameter can not be nil.', 2) end" + vbCrLf + _
                     "    if type(collection) == 'table' then" + vbCrLf + _
                     "        local i = 0" + vbCrLf + _
                     "        return function()" + vbCrLf + _
                     "            i = i + 1" + vbCrLf + _
                     "            while i <= #collection do" + vbCrLf + _
                     "                return collection[i]" + vbCrLf + _
                     "            end" + vbCrLf + _
                     "        end" + vbCrLf + _
                     "    elseif type(collection) == 'userdata' then" + vbCrLf + _
                     "        if collection:GetType().IsArray then" + vbCrLf + _
                     "            local i = -1" + vbCrLf + _
                     "            return function()" + vbCrLf + _
                     "                i = i + 1" + vbCrLf + _
                     "                while i < collection.Length do" + vbCrLf + _
                     "                    return collection[i]" + vbCrLf + _
                     "                end" + vbCrLf + _
                     "            end" + vbCrLf + _
                     "        else" + vbCrLf + _
                     "            local it = collection:GetEnumerator()" + vbCrLf + _
                     "            return function()" + vbCrLf + _
                     "                while it:MoveNext() do" + vbCrLf + _
                     "                    return it.Current" + vbCrLf + _
                     "                end" + vbCrLf + _
                     "                return nil" + vbCrLf + _
                     "            end" + vbCrLf + _
                     "        end" + vbCrLf + _
                     "    else" + vbCrLf + _
                     "        error('enum parameter must be a collection.', 2)" + vbCrLf + _
                     "    end" + vbCrLf + _
                     "end"

    ''' <summary>
    ''' Collects each item yielded by enum and concatenates them, using ',' when sep is nil.
    ''' </summary>
    Private Const CODE_JOIN As String = "function join(collection, sep)" + vbCrLf + _
                     "    local t = {}" + vbCrLf + _
                     "    for v in enum(collection) do" + vbCrLf + _
                     "print(v)" + vbCrLf + _
                     "        table.insert(t, v)" + vbCrLf + _
                     "    end" + vbCrLf + _
                     "    return table.concat(t, sep or ',')" + vbCrLf + _
                     "end"

    ''' <summary>
    ''' The level-one long bracket [=[ ]=] holds the text, so quotes and backslashes need no
    ''' escaping; the '\r\n' argument makes RenderText end the output line.
    ''' </summary>
    Private Const CODE_RENDER_LINE As String = "{0}({1}, [=[{2}]=], '\r\n'); " '0:FUNC_RENDER_TEXT 1:lineNum 2:line
    ''' <summary>
    ''' Passing nil means no line break, used for text fragments around statements.
    ''' </summary>
    Private Const CODE_RENDER_TEXT As String = "{0}({1}, [=[{2}]=], nil); "    '0:FUNC_RENDER_TEXT 1:lineNum 2:text
#End Region

#Region "Member Variables"
    Private _regVar As New Regex(REG_VAR, RegexOptions.Compiled)
    Private _regStat As New Regex(REG_STAT, RegexOptions.Compiled)
    Private _regVarEscape As New Regex(REG_VAR_ESCAPE_TAG, RegexOptions.Compiled)
    Private _regStatEscape As New Regex(REG_STAT_ESCAPE_TAG, RegexOptions.Compiled)

    Private _sErrorMessage As String
    Public ReadOnly Property ErrorMessage As String
        Get
            Return _sErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Shared across instances: SetTemplate compares against s_lastTemplate, Generate runs
    ''' s_sLuaCode, and RenderText fills s_sb.
    ''' </summary>
    Private Shared s_lastTemplate As String
    Private Shared s_sb As New StringBuilder
    Private Shared s_lua As Lua = Nothing
    Private Shared s_sLuaCode As String = Nothing

#End Region

#Region "Function"
    Public Sub New()
        If s_lua Is Nothing Then
            s_lua = New Lua()
            ' Lua calls into the instance that first built the interpreter, but RenderText writes
            ' only to shared s_sb, so output reaches whichever instance calls Generate.
            s_lua.RegisterFunction(FUNC_RENDER_TEXT, Me, Me.GetType().GetMethod(FUNC_RENDER_TEXT))
            s_lua.DoString(CODE_ENUM)
            s_lua.DoString(CODE_JOIN)
        End If
    End Sub

    Public Function SetTemplate(ByVal sTemplate As String) As Boolean
        Dim bResult As Boolean = False

        Try
            ' Recompiles only when the template changed; on an exception the earlier compiled code
            ' stays and False is returned.
            If s_lastTemplate <> sTemplate Then
                s_sLuaCode = Me.MakeLuaCodeFromTemplate(sTemplate)
                s_lastTemplate = sTemplate
            End If

            bResult = True
        Catch ex As Exception
            Me._sErrorMessage = ex.Message
        End Try

        Return bResult
    End Function

    Public Function Generate() As String
        Dim sResult As String = Nothing

        Dim iResult As Integer = -1

        Try
            If s_sLuaCode Is Nothing Then Throw New Exception("Call SetTemplate first please!")

            s_sb.Clear()

            ' The chunk ends with 'return 0', but a statement such as #{if x then return -1 end}
            ' ends it early and makes Generate return Nothing.
            Dim result As Object() = s_lua.DoString(s_sLuaCode)

            iResult = CInt(result(0))

            If iResult = -1 Then Return Nothing

            sResult = s_sb.ToString()
        Catch ex As LuaScriptException
            Dim errMsg As String
            ' A .NET exception raised inside a called CLR method arrives wrapped, so its own
            ' message is preferred.
            If ex.InnerException IsNot Nothing Then
                errMsg = ex.InnerException.Message
            Else
                errMsg = ex.Message
            End If
            Me._sErrorMessage = errMsg + vbCrLf + "Lua Source:" + vbCrLf + Me.GetLuaCodeWithLineNum(s_sLuaCode)
        Catch ex As Exception
            Me._sErrorMessage = ex.Message
        End Try

        Return sResult
    End Function

    Private Function GetLuaCodeWithLineNum(ByVal sCode As String) As String
        Dim sb As New StringBuilder

        Dim lineNum As Integer = 1

        ' Stops at the first blank line; numbers are padded to width three and count Lua lines,
        ' not template lines.
        For Each oneLine As String In Regex.Split(sCode, vbCrLf)
            If oneLine.Trim() = String.Empty Then Exit For
            sb.AppendFormat("{0,3} : {1}" + vbCrLf, lineNum, oneLine)
            lineNum += 1
        Next

        Return sb.ToString()
    End Function

    Public Function SetParam(ByVal param As Dictionary(Of String, Object)) As Boolean
        ' Values are set after the reset as globals, so they land in the fresh globals table and
        ' are gone after the next reset.
        s_lua.DoString(CODE_RESET_ENV)

        Dim key As String

        For Each key In param.Keys
            s_lua(key) = param(key)
        Next

        Return True
    End Function

    Public Function SetLuaParam(ByVal sLuaParam As String) As Boolean
        Dim bResult As Boolean = False

        ' Resetting first means globals from any earlier SetParam or SetLuaParam disappear before
        ' this script runs.
        s_lua.DoString(CODE_RESET_ENV)

        Try
            s_lua.DoString(sLuaParam)

            bResult = True
        Catch ex As LuaScriptException
            Me._sErrorMessage = ex.Message + vbCrLf + "Param Source:" + vbCrLf + Me.GetLuaCodeWithLineNum(sLuaParam)
        End Try

        Return bResult
    End Function

    Private Function MakeLuaCodeFromTemplate(ByVal sTemplate As String) As String
        Dim stmt As New StringBuilder
        Dim iLastIndex As Integer
        Dim iLineNum As Integer = 1

        ' Example: 'a #{for i=1,2 do} b ${i}' emits RenderText(1, [=[a ]=], nil); then 'for i=1,2
        ' do ', then RenderText(1, [=[ b ]=] .. (i) .. [=[]=], nil); with no line break, so the
        ' loop body can continue on later template lines.
        For Each sLine As String In Regex.Split(sTemplate, vbCrLf)
            If _regStat.IsMatch(sLine) Then
                iLastIndex = 0

                For Each m As Match In _regStat.Matches(sLine)
                    If m.Index > iLastIndex Then
                        stmt.AppendFormat(CODE_RENDER_TEXT, FUNC_RENDER_TEXT, iLineNum, ReplaceVar(sLine.Substring(iLastIndex, m.Index - iLastIndex)))
                        stmt.AppendLine()
                    End If

                    stmt.Append(m.Groups(1).Value + " ")
                    iLastIndex = m.Index + m.Length
                    stmt.AppendLine()
                Next

                If iLastIndex < sLine.Length Then
                    stmt.AppendFormat(CODE_RENDER_TEXT, FUNC_RENDER_TEXT, iLineNum, ReplaceVar(sLine.Substring(iLastIndex)))
                End If
            Else
                ' Lines without statements always end with a CRLF in the output.
                stmt.AppendFormat(CODE_RENDER_LINE, FUNC_RENDER_TEXT, iLineNum, ReplaceVar(sLine))
                stmt.AppendLine()
            End If

            iLineNum += 1
        Next

        stmt.AppendLine("return 0")

        Return stmt.ToString
    End Function

    Public Function RenderText(ByVal iLine As Integer, ByVal sLine As String, ByVal newLine As String) As Boolean
        ' Any non-Nothing newLine adds CRLF, whatever its value.
        s_sb.Append(sLine + CStr(IIf(newLine Is Nothing, String.Empty, vbCrLf)))
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the shared interpreter for all instances; the next constructor call creates and
        ' sets up a new one.
        If s_lua IsNot Nothing Then
            s_lua.Close()
            s_lua = Nothing
        End If
    End Sub
#End Region

#Region "Helper"
    Private Function Escape(ByVal str As String) As String
        Dim result As String = str

        ' Runs after ${...} substitution, so '#\{' and '$\{' come out as literal '#{' and '${' and
        ' are never treated as tags.
        result = _regStatEscape.Replace(result, REG_STAT_TAG_START.Replace("\", ""))
        result = _regVarEscape.Replace(result, REG_VAR_ESCAPE_TAG.Replace("\", ""))

        Return result
    End Function

    Private Function ReplaceVar(ByVal str As String) As String
        ' Closes the long bracket, concatenates the parenthesised expression and reopens it:
        ' 'x=${a+1}' becomes 'x=]=] .. (a+1) .. [=[', which inside the wrapper gives [=[x=]=] ..
        ' (a+1) .. [=[]=].
        Return Escape(_regVar.Replace(str, "]=] .. ($1) .. [=["))
    End Function
#End Region
End Class
