' Holds validation results and provides diagnostic tracing that writes only when the Diagnostic
' setting is on. The logging aspect is woven around methods: it builds the method's full name once
' when the aspect is initialized at build time, then entry writes an Enter line and indents.
' Success or an exception each unindent again, so the trace indentation stays balanced across
' nested calls. On failure it writes one error line listing the instance, every argument and the
' exception type and message. The static helpers check the same setting before writing anything.
Imports albefen.Mappetizer4ArcGIS.Core.Coretools

Namespace Coretools

    Public Class ValidationMessage

        Public Property ValidationType As ValidationTypeEnum
        Public Property Message As String

    End Class

End Namespace

Namespace Logging

    <Serializable()> _
    Friend Class LoggingAttribute
        Inherits PostSharp.Aspects.OnMethodBoundaryAspect

        ''' <summary>
        ''' Built once in CompileTimeInitialize as "Namespace.Type.Method", so the runtime handlers
        ''' only format a stored string.
        ''' </summary>
        Private _strMethodName As String

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub CompileTimeInitialize(ByVal method As System.Reflection.MethodBase, ByVal aspectInfo As PostSharp.Aspects.AspectInfo)
            ' keep the method name for all further usages
            _strMethodName = method.DeclaringType.FullName & "." & method.Name
        End Sub

        Public Overrides Sub OnEntry(ByVal args As PostSharp.Aspects.MethodExecutionArgs)
            MyBase.OnEntry(args)

            If My.Settings.Diagnostic = True Then
                Trace.TraceInformation(String.Format("{0}: Enter", _strMethodName))
                ' Nested traced calls appear indented under this one; OnSuccess or OnException
                ' must undo this indent.
                Trace.Indent()
            End If
        End Sub

        Public Overrides Sub OnSuccess(ByVal args As PostSharp.Aspects.MethodExecutionArgs)
            MyBase.OnSuccess(args)

            If My.Settings.Diagnostic = True Then
                Trace.Unindent()
                Trace.TraceInformation(String.Format("{0}: Leave", _strMethodName))
            End If
        End Sub

        Public Overrides Sub OnException(ByVal args As PostSharp.Aspects.MethodExecutionArgs)
            MyBase.OnException(args)

            If My.Settings.Diagnostic = True Then
                ' Unindented first so the error line lines up with the matching Enter line.
                Trace.Unindent()

                Dim strBuilder As New System.Text.StringBuilder(1024)

                strBuilder.Append(_strMethodName)
                strBuilder.Append("(")

                ' Serialize the arguments (separated by comas)
                Dim argumentsCount As Integer = args.Arguments.Count
                ' Nothing for shared methods, in which case the "this=" part is left out.
                Dim thisObject As Object = args.Instance

                If thisObject IsNot Nothing Then
                    strBuilder.Append("this=")
                    strBuilder.Append(thisObject)
                    If argumentsCount > 0 Then strBuilder.Append("; ")
                End If

                For i As Integer = 0 To argumentsCount - 1
                    If i > 0 Then strBuilder.Append(", ")
                    ' Null arguments print as "null"; for instance x and arguments (5, Nothing)
                    ' the line reads "Ns.C.M(this=x; 5, null): Exception InvalidCastException:
                    ' ...".
                    strBuilder.Append(If(args.Arguments.GetArgument(i), "null"))
                Next

                strBuilder.AppendFormat("): Exception ")
                strBuilder.Append(args.Exception.[GetType]().Name)
                strBuilder.Append(": ")
                strBuilder.Append(args.Exception.Message)

                Trace.TraceError(strBuilder.ToString())
            End If
        End Sub

    End Class


    Friend NotInheritable Class TraceFunctions

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes the searched ID, then the ID and alias of each field in the list, so a failed
        ''' field lookup can be compared against what was available; a missing list is reported and
        ''' nothing else is written.
        ''' </summary>
        Public Shared Sub TraceGetXmlFieldNumber(ByVal fieldList As System.Collections.Generic.IList(Of albefen.Mappetizer4ArcGIS.Core.Attributes.MVFieldInfo), ByVal intFieldID As Integer)
            If My.Settings.Diagnostic = True Then
                Trace.TraceInformation(String.Format("SearchID: {0}", intFieldID.ToString))

                If fieldList Is Nothing Then
                    Trace.TraceInformation("fieldList is Nothing")
                    Return
                End If

                For Each objMVFieldInfo As albefen.Mappetizer4ArcGIS.Core.Attributes.MVFieldInfo In fieldList
                    Trace.TraceInformation(String.Format("Field: {0} {1}", objMVFieldInfo.ID, objMVFieldInfo.AliasName))
                Next
            End If
        End Sub

        Public Shared Sub TraceInformation(ByVal message As String)
            If My.Settings.Diagnostic Then Trace.TraceInformation(message)
        End Sub

    End Class

End Namespace
