' Stand-in for the maker's Ralvaria.Utilities utility modules: modGeneral (database value
' conversions, exception text, calling function), modsysUtilities (the application data folder,
' saving text), modByteFunctions (bytes and strings) and APP_TYPE.

Namespace Ralvaria.Utilities

    ''' <summary>
    ''' XPressReports.vb imports APP_TYPE but uses none of its members. It is a module and not an
    ''' Enum: importing an Enum type brings in the shared members of System.Enum, and its
    ''' Enum.Format then hides Microsoft.VisualBasic's Format(Now, "HHmmss") in that file.
    ''' </summary>
    Public Module APP_TYPE
    End Module

    Public Module modGeneral

        ''' <summary>The value as text; sDefault for Nothing or DBNull.</summary>
        Public Function NullToString(oValue As Object, Optional sDefault As String = "") As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return sDefault
            Return oValue.ToString()
        End Function

        ''' <summary>The value as a whole number (a Boolean gives 1 or 0); iDefault for Nothing, DBNull or text that is no number.</summary>
        Public Function NullToInteger(oValue As Object, Optional iDefault As Integer = 0) As Integer
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return iDefault
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), 1, 0)
            If TypeOf oValue Is String Then
                Dim d As Double
                If Double.TryParse(CStr(oValue).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return CInt(d)
                Return iDefault
            End If
            Try
                Return Convert.ToInt32(oValue, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return iDefault
            End Try
        End Function

        Public Function NullToInt(oValue As Object, Optional iDefault As Integer = 0) As Integer
            Return NullToInteger(oValue, iDefault)
        End Function

        ''' <summary>The value as a Boolean: numbers are True when not 0, text may be true/false or a number.</summary>
        Public Function NullToBoolean(oValue As Object, Optional bDefault As Boolean = False) As Boolean
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return bDefault
            If TypeOf oValue Is Boolean Then Return CBool(oValue)
            If TypeOf oValue Is String Then
                Dim s As String = CStr(oValue).Trim()
                Dim b As Boolean
                If Boolean.TryParse(s, b) Then Return b
                Dim d As Double
                If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d <> 0
                Return bDefault
            End If
            Try
                Return Convert.ToDouble(oValue, CultureInfo.InvariantCulture) <> 0
            Catch ex As Exception
                Return bDefault
            End Try
        End Function

        ''' <summary>
        ''' The value as a date: a date as it is, text as SQLite keeps dates (yyyy-MM-dd HH:mm:ss.FFFFFFF)
        ''' or any other readable form, a whole number as ticks. dDefault for Nothing, DBNull or
        ''' anything unreadable.
        ''' </summary>
        Public Function NullToDate(oValue As Object, Optional dDefault As Date = Nothing) As Date
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return dDefault
            If TypeOf oValue Is Date Then Return CDate(oValue)
            If TypeOf oValue Is DateTimeOffset Then Return CType(oValue, DateTimeOffset).DateTime
            If TypeOf oValue Is Long OrElse TypeOf oValue Is Integer Then
                Dim lTicks As Long = CLng(oValue)
                If lTicks >= Date.MinValue.Ticks AndAlso lTicks <= Date.MaxValue.Ticks Then Return New Date(lTicks)
                Return dDefault
            End If
            Dim s As String = oValue.ToString().Trim()
            Dim d As Date
            Dim asFormats() As String = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd"}
            If Date.TryParseExact(s, asFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
            Return dDefault
        End Function

        ''' <summary>The exception's type and message, those of up to iDepth inner exceptions, and its stack trace.</summary>
        Public Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String
            If e Is Nothing Then Return ""
            Dim sb As New StringBuilder
            Dim ex As Exception = e
            Dim iLevel As Integer = 0
            While ex IsNot Nothing AndAlso iLevel <= iDepth
                If iLevel > 0 Then sb.AppendLine("---Inner Exception---")
                sb.AppendLine(ex.GetType().FullName & ": " & ex.Message)
                ex = ex.InnerException
                iLevel += 1
            End While
            If e.StackTrace IsNot Nothing Then sb.AppendLine(e.StackTrace)
            Return sb.ToString()
        End Function

        ''' <summary>"Class.Method" of the stack frame iDepth of st (1 is the caller of the method that made st).</summary>
        Public Function GetCallingFunction(iDepth As Integer, st As System.Diagnostics.StackTrace) As String
            If st Is Nothing OrElse iDepth < 0 OrElse iDepth >= st.FrameCount Then Return ""
            Dim mb As System.Reflection.MethodBase = st.GetFrame(iDepth).GetMethod()
            If mb Is Nothing Then Return ""
            If mb.DeclaringType Is Nothing Then Return mb.Name
            Return mb.DeclaringType.Name & "." & mb.Name
        End Function

    End Module

    Public Module modsysUtilities

        ''' <summary>
        ''' The application data folder of XPressReports (under the user's application data), with a
        ''' trailing separator; created when bCreate and missing.
        ''' </summary>
        Public Function GetAndCreateAppDataPath(Optional bCreate As Boolean = True) As String
            Dim sBase As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            If String.IsNullOrEmpty(sBase) Then sBase = Path.GetTempPath()
            Dim sPath As String = Path.Combine(sBase, "XPressReports")
            If bCreate AndAlso Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
            Return sPath & Path.DirectorySeparatorChar
        End Function

        ''' <summary>Writes (or appends) sText to sFileName as UTF-8. False with sErr set on failure.</summary>
        Public Function SaveTextToFile(sText As String, sFileName As String, Optional ByRef sErr As String = "", Optional bAppend As Boolean = False) As Boolean
            Try
                Using sw As New StreamWriter(sFileName, bAppend, Encoding.UTF8)
                    sw.Write(sText)
                End Using
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function

    End Module

    Public Module modByteFunctions

        ''' <summary>The last iLength characters of s (all of it when shorter; "" for Nothing).</summary>
        Public Function Right(s As String, iLength As Integer) As String
            If s Is Nothing OrElse iLength <= 0 Then Return ""
            If iLength >= s.Length Then Return s
            Return s.Substring(s.Length - iLength)
        End Function

        ''' <summary>The UTF-8 bytes of s.</summary>
        Public Function StringToByteArray(s As String) As Byte()
            Return Encoding.UTF8.GetBytes(If(s, ""))
        End Function

        ''' <summary>Writes baData from iOffset on to sFileName, appending when bAppend. False on failure.</summary>
        Public Function ByteArrayToFile(sFileName As String, baData As Byte(), Optional bAppend As Boolean = False, Optional iOffset As Integer = 0) As Boolean
            Try
                If baData Is Nothing Then Return False
                Using fs As New FileStream(sFileName, If(bAppend, FileMode.Append, FileMode.Create), FileAccess.Write)
                    fs.Write(baData, iOffset, baData.Length - iOffset)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Module

End Namespace
