' The start: a console host that does the platform's part for one request. It signs a user in, sets
' the host's settings and request, runs one public shared function of OBRIVIA.Mails named on the
' command line and prints what came back.
'
'   Example [--user NAME] [--entity TABLE[:FILTER]] [--set FIELD=VALUE]... Class.Function [ARG | NAME=VALUE]...
'
' Arguments fill the parameters in order, or by name. Parameters the platform fills itself come from
' the session: the ProcessHelper (Ret), the user's EmailAccount, the entity (a new sEmailAccounts row
' unless --entity names one), the ConfToken and a DataManager. In a form's process (one taking Ret)
' an optional Object parameter left out or empty travels as DBNull, as the platform sends an empty
' form field; elsewhere it keeps its default. Lists take ";"-separated
' values (file paths for attachments).
Imports System.Collections
Imports System.Net.Mail
Imports System.Reflection
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Security
Imports OBRIVIA.Web

Module Program
    Function Main(args As String()) As Integer
        ' Options are taken in pairs from the front. What is left is Class.Function and its
        ' arguments.
        Dim rest As New List(Of String)(args)
        Dim userName = "demo", entitySpec = "sEmailAccounts", fields As New List(Of String)
        ' A trailing option without a value stays in place and fails the check below. An unknown
        ' "--" word ends option parsing and is taken as the function name.
        While rest.Count > 1 AndAlso rest(0).StartsWith("--")
            Select Case rest(0)
                Case "--user" : userName = rest(1)
                Case "--entity" : entitySpec = rest(1)
                Case "--set" : fields.Add(rest(1))
                Case Else : Exit While
            End Select
            rest.RemoveRange(0, 2)
        End While
        If rest.Count = 0 OrElse Not rest(0).Contains(".") Then
            Console.Error.WriteLine("usage: Example [--user NAME] [--entity TABLE[:FILTER]] [--set FIELD=VALUE]... Class.Function [ARG | NAME=VALUE]...")
            Return 2
        End If

        ' The host's part: settings, request and the signed-in user.
        For Each line In IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "settings.txt"))
            If line.Contains("=") AndAlso Not line.StartsWith("#") Then OBRIVIA.Config.AppSettings.Add(line.Split("="c)(0).Trim(), line.Substring(line.IndexOf("="c) + 1).Trim())
        Next
        HttpContextManager.Current = New HttpContext()
        HttpContextManager.Current.Request.Url = New Uri(OBRIVIA.Config.AppSettings("RequestUrl").Value)
        HttpContextManager.Current.Request.ApplicationPath = OBRIVIA.Config.AppSettings("ApplicationPath").Value
        ' This one token is stored in GlobalVars and handed to the entity, the ProcessHelper and
        ' every ConfToken parameter.
        Dim token As New ConfToken(New UserSecurity(userName))
        GlobalVars.ConfToken = token

        ' "sContacts:Id=5" gives table "sContacts" and filter "Id=5". The filter is everything
        ' after the first colon.
        Dim table = entitySpec.Split(":"c)(0)
        Dim entity = If(entitySpec.Contains(":"), New EntityObject(table, entitySpec.Substring(table.Length + 1), token), New EntityObject(table, token))
        ' Each --set splits at its first "=", so "Name=a=b" sets Name to "a=b". Without "=", the
        ' whole text is both the field name and the value.
        For Each f In fields
            entity(f.Split("="c)(0)) = f.Substring(f.IndexOf("="c) + 1)
        Next

        ' "Inbox.Read" gives class Inbox and function Read, while "Sub.Cls.Fn" gives class
        ' Sub.Cls.
        Dim typeName = rest(0).Substring(0, rest(0).LastIndexOf("."c)), methodName = rest(0).Substring(typeName.Length + 1)
        ' Passing True makes an unknown class throw instead of returning Nothing.
        Dim type = GetType(OBRIVIA.Mails.Mail).Assembly.GetType("OBRIVIA.Mails." & typeName, True)
        Dim values = rest.Skip(1).ToList()
        Dim ret As New ProcessHelper With {.ConfToken = token}
        Dim method As MethodInfo = Nothing, callArgs As Object() = Nothing
        ' The first overload that Bind accepts is called, in the order reflection lists them. When
        ' several overloads fit, the choice rests on that order.
        For Each m In type.GetMethods(BindingFlags.Public Or BindingFlags.Static).Where(Function(x) x.Name = methodName)
            callArgs = Bind(m, values, token, entity, ret)
            If callArgs IsNot Nothing Then method = m : Exit For
        Next
        If method Is Nothing Then
            Console.Error.WriteLine("No overload of " & rest(0) & " takes these arguments.")
            Return 2
        End If

        Console.WriteLine("== " & type.Name & "." & method.Name & "(" & String.Join(", ", method.GetParameters().Select(Function(p) p.Name)) & ")")
        Dim code = 0
        Try
            ' Exceptions thrown by the function arrive wrapped in TargetInvocationException. Other
            ' exceptions are not caught here.
            Dim result = method.Invoke(Nothing, callArgs)
            Console.WriteLine("Returned:")
            Print(result, "  ")
        Catch ex As TargetInvocationException
            Console.WriteLine("Threw " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
            code = 1
        End Try
        ' Invoke writes ByRef results back into callArgs, so a ByRef ProcessHelper replaced by the
        ' function is the one found here. This is Nothing when the function takes no
        ' ProcessHelper, and then Ret is not printed.
        Dim usedRet = callArgs.OfType(Of ProcessHelper).FirstOrDefault()
        If usedRet IsNot Nothing Then
            Console.WriteLine("Ret: Success=" & usedRet.Success)
            If usedRet.SuccessMessage IsNot Nothing Then Console.WriteLine("  SuccessMessage: " & usedRet.SuccessMessage)
            If usedRet.WarningMessage IsNot Nothing Then Console.WriteLine("  WarningMessage: " & usedRet.WarningMessage)
            If usedRet.JSCode IsNot Nothing Then Console.WriteLine("  JSCode: " & usedRet.JSCode)
            Dim ex = usedRet.LastException
            While ex IsNot Nothing
                Console.WriteLine("  LastException: " & ex.GetType().Name & ": " & ex.Message)
                ex = ex.InnerException
            End While
        End If
        Return code
    End Function

    ''' <summary>The arguments for m, or Nothing when the values don't fit its parameters.</summary>
    Function Bind(m As MethodInfo, values As List(Of String), token As ConfToken, entity As EntityObject, ret As ProcessHelper) As Object()
        ' Holds the raw text for each parameter index. Nothing means no value was given.
        Dim ps = m.GetParameters()
        Dim given(ps.Length - 1) As String
        Dim position = 0
        For Each v In values
            Dim eq = v.IndexOf("="c)
            ' A value binds by name only when the text before its first "=" matches a parameter
            ' name, ignoring case.
            Dim named = If(eq > 0, Array.FindIndex(ps, Function(p) p.Name.Equals(v.Substring(0, eq), StringComparison.OrdinalIgnoreCase)), -1)
            If named >= 0 Then
                given(named) = v.Substring(eq + 1)
                Continue For
            ElseIf eq > 0 AndAlso Text.RegularExpressions.Regex.IsMatch(v.Substring(0, eq), "^\w+$") Then
                Return Nothing
            End If
            ' Positional values skip session-filled and already named parameters, and position
            ' never goes back: for (Ret, to) with "a@b", Ret is skipped and to gets "a@b". A later
            ' NAME=VALUE overwrites an earlier positional value.
            While position < ps.Length AndAlso (FromSession(ps(position).ParameterType) OrElse given(position) IsNot Nothing)
                position += 1
            End While
            ' More values than free parameters means this overload does not fit.
            If position >= ps.Length Then Return Nothing
            given(position) = v
        Next
        Dim callArgs(ps.Length - 1) As Object
        ' A ByRef ProcessHelper counts too, because its type name "ProcessHelper&" has the same
        ' start.
        Dim isForm = ps.Any(Function(p) FromSession(p.ParameterType) AndAlso p.ParameterType.Name.StartsWith("ProcessHelper"))
        For i = 0 To ps.Length - 1
            Dim t = ps(i).ParameterType
            If t.IsByRef Then t = t.GetElementType()
            If FromSession(t) Then
                callArgs(i) = SessionValue(t, token, entity, ret)
            ElseIf given(i) IsNot Nothing Then
                Try
                    callArgs(i) = Convert(given(i), t)
                Catch ex As Exception
                    ' A value that cannot be converted rejects this overload, so the next one is
                    ' tried.
                    Return Nothing
                End Try
            ElseIf ps(i).IsOptional Then
                ' An omitted optional Object becomes DBNull in a form's process. Any other omitted
                ' optional parameter gets its declared default.
                callArgs(i) = If(t Is GetType(Object) AndAlso isForm, DBNull.Value, ps(i).DefaultValue)
            ElseIf t.IsValueType OrElse t Is GetType(String) Then
                Return Nothing
            End If
        Next
        Return callArgs
    End Function

    Function FromSession(t As Type) As Boolean
        If t.IsByRef Then t = t.GetElementType()
        ' Types must match exactly after ByRef is removed, so a subclass of one of these is not
        ' filled from the session.
        Return {GetType(ProcessHelper), GetType(EmailAccount), GetType(EntityObject), GetType(IEntity), GetType(EntityCollection),
                GetType(ConfToken), GetType(DataManager), GetType(FormSender)}.Contains(t)
    End Function

    Function SessionValue(t As Type, token As ConfToken, entity As EntityObject, ret As ProcessHelper) As Object
        If t Is GetType(ProcessHelper) Then Return ret
        If t Is GetType(EmailAccount) Then Return token.UserSecurity.EmailAccountSettings
        If t Is GetType(EntityCollection) Then Return New EntityCollection From {entity}
        If t Is GetType(ConfToken) Then Return token
        If t Is GetType(DataManager) Then Return New DataManager()
        If t Is GetType(FormSender) Then Return New FormSender()
        ' EntityObject and IEntity parameters both get the same entity.
        Return entity
    End Function

    Function Convert(value As String, t As Type) As Object
        If t Is GetType(Object) Then Return If(value = "", DBNull.Value, value)
        ' "1;2" gives a List(Of Long) of 1 and 2. A failure converting any piece rejects the
        ' overload in Bind.
        If t Is GetType(ArrayList) Then Return New ArrayList(value.Split(";"c))
        If t Is GetType(List(Of Long)) Then Return value.Split(";"c).Select(Function(s) CLng(s)).ToList()
        If t Is GetType(List(Of Attachment)) Then Return value.Split(";"c).Select(Function(s) New Attachment(s)).ToList()
        ' Otherwise Visual Basic conversion rules apply, so "42" fits Integer and "True" fits
        ' Boolean.
        Return CTypeDynamic(value, t)
    End Function

    Sub Print(value As Object, indent As String)
        If value Is Nothing Then
            Console.WriteLine(indent & "(Nothing)")
        ElseIf TypeOf value Is String OrElse value.GetType().IsPrimitive OrElse TypeOf value Is Date Then
            Console.WriteLine(indent & value.ToString())
        ElseIf TypeOf value Is IEnumerable Then
            Dim n = 0
            For Each item In CType(value, IEnumerable)
                n += 1
                Console.WriteLine(indent & "[" & n & "]")
                Print(item, indent & "  ")
            Next
            If n = 0 Then Console.WriteLine(indent & "(empty)")
        Else
            ' Other objects show their public properties and fields, static ones included. Indexed
            ' properties print empty.
            For Each member In value.GetType().GetMembers().Where(Function(x) TypeOf x Is PropertyInfo OrElse TypeOf x Is FieldInfo)
                Dim v = If(TypeOf member Is PropertyInfo, If(CType(member, PropertyInfo).GetIndexParameters().Length > 0, Nothing, CType(member, PropertyInfo).GetValue(value)), CType(member, FieldInfo).GetValue(value))
                Dim text = If(v, "").ToString()
                ' Byte arrays are tested before IEnumerable so their content shows as a length,
                ' not one line per byte.
                If TypeOf v Is Byte() Then
                    Console.WriteLine(indent & member.Name & ": " & CType(v, Byte()).Length & " bytes")
                ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    Console.WriteLine(indent & member.Name & ":")
                    Print(v, indent & "  ")
                Else
                    ' A 1000-character text prints its first 300 characters followed by "… (1000
                    ' characters)".
                    Console.WriteLine(indent & member.Name & ": " & If(text.Length > 300, text.Substring(0, 300) & "… (" & text.Length & " characters)", text))
                End If
            Next
        End If
    End Sub
End Module
