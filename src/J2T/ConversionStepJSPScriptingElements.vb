' Turns JSP scripting elements into XML elements whose content attribute holds the HTML-encoded
' Java code, or deletes them. Execute makes three passes over the text in a fixed order:
' declarations, then expressions, then scriptlets. Each pass goes through DoRegExScripting, which
' rewrites one match per loop turn and logs it through RecordEntry. Whether code is kept or
' removed is asked once by AuthJava and remembered in mFirst and mRemove, so every element gets
' the same treatment.
Imports com.sap.bi.et.common.BExTextServices
Imports System.ComponentModel.TypeConverter
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Drawing.Drawing2D
Imports com.sap.bi.et.wad.pageobjects.XSLServices
Imports com.sap.bi.et.common.appl.Log.Debug
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common
Imports CONVERSIONLOG


Namespace J2T
    Friend Class ConversionStepJSPScriptingElements
        Inherits ConversionStep
        ''' <summary>
        ''' True until AuthJava has asked. Execute never resets these fields, so one answer holds
        ''' for all later passes and runs of this step instance.
        ''' </summary>
        Public mFirst As Boolean = True
        ''' <summary>
        ''' Set from the dialog: True when the user answered No, meaning the code is removed.
        ''' </summary>
        Public mRemove As Boolean = True

        Private Function AuthJava() As Boolean
            ' In batch mode no dialog is shown and the code is always kept, whatever mRemove
            ' holds.
            If com.sap.bi.et.common.BExTrace.TrcBatch.TraceError Then
                Return True
            End If
            If mFirst Then
                ' Only the first call shows the dialog; answering No removes the code, any other
                ' answer keeps it.
                mRemove = (Message.MsgBox("For security reasons, deploying Java Code on the Server is " & vbCrLf & "not granted to a person with your authorizations," & vbCrLf & "This Template contains Java Code." & vbCrLf & "You should consider one of the alternatives to avoid Scripting Element usage:" & vbCrLf & " a) Using JSTL 1.0 / EL Elements" & vbCrLf & " b) Deploying a Tag-Library" & vbCrLf & "Regarding this Template, you have the following Options: Press " & vbCrLf & "-[Yes]to Retain the Java-Code ( publishing will remove it )" & vbCrLf & "-[No] to Remove All the Java-Code" & vbCrLf & "-[Cancel] To edit the raw file, press [Not implemented Yet]", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Java Coding Authorization Check ") = MsgBoxResult.No)
                mFirst = False
            End If
            ' True means the caller inserts a replacement element; False means the element is
            ' simply deleted.
            Return Not mRemove
        End Function

        Public Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                             , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "JSPSCRIPTING", idtaSteplist, iTraceSW)
        End Sub
        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            Dim Result As Boolean 'Is Initialized to false by compiler
            Dim lTextinStripped As String = oTextIn
            ' Up to the first %>, also across lines. For example, <%!int a;%> gives the content
            ' "int a;".
            Dim s1 As String = "(?s)<%!(.*?(?=%>))%>"
            lTextinStripped = DoRegExScripting(lTextinStripped, s1, "jsp:declaration")
            ' The group stops before the first %>, and the trailing .? takes the last character
            ' before it. For example, <%=name%> gives the content "name".
            s1 = "(?s)<%=((.(?!%>))*.?)%>"
            lTextinStripped = DoRegExScripting(lTextinStripped, s1, "jsp:expression")
            ' <%  if ( name!=null) { %>
            'Cannot Not Avoid java code writing Parsing pb like Temlate Test14
            ' <%  if ( name!=null) { %>
            ' <bi:outputText value="<%=name%>" style="position:absolute; top:100px; left:50px; height:50px; vertical-align:middle;"/>
            ' <% } else { %>
            ' <bi:outputText value="" style="position:absolute; top:100px; left:50px; height:50px; vertical-align:middle;"/>
            ' <% } %>
            s1 = "<%\s(.*(?=%>))%>"
            ' The whitespace required after <% keeps <%!, <%=, <%@ and <%-- out of this pattern.
            ' For example, <% if (x) { %> gives the content "if (x) { ". Code may span lines.
            s1 = "(?s)<%\s((.(?!%>))*.?)%>"
            lTextinStripped = DoRegExScripting(lTextinStripped, s1, "jsp:scriplet")
            oTextOut = lTextinStripped
            ' State is Executed whether the code was kept or removed.
            oState = IWADConversion.EnumState.Executed
            Return True
        End Function


        ''' <summary>
        ''' Logs one rewrite. The match index is turned into line and column in the new text, which
        ''' is unchanged before that index, and the old and new text are stored with the matched
        ''' source.
        ''' </summary>
        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String _
                                    , ByVal iMatch As Match, ByVal iComment As String)
            Dim mLC As Integer
            Dim mCC As Integer
            Index2LinePos(lStep, iMatch.Index, mLC, mCC)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index _
                       , mLC, mCC, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        ''' <summary>
        ''' Each loop turn takes the first match, cuts it out and, when AuthJava allows, inserts
        ''' &lt;tag content="..." /&gt; at the same index. For example, &lt;%=a%&gt; with
        ''' jsp:expression becomes &lt;jsp:expression content="a" /&gt;. The loop ends when no match
        ''' is left or after cEndlesslimit turns; oCount numbers log entries across all passes.
        ''' </summary>
        Private Function DoRegExScripting(ByVal iInput As String, ByVal iInpat As String, ByVal iRetag As String) As String
            Dim mInRegEx As Regex = New Regex(iInpat)
            Dim mOutstr As String = iInput
            Dim ctr As Integer = 0
            While (Regex.Matches(mOutstr, iInpat).Count > 0) And (ctr < cEndlesslimit)
                ctr += 1
                Dim mmatch As Match = mInRegEx.Match(mOutstr, 0)
                oCount += 1
                Dim mLS As String = mOutstr
                ' Removal happens before AuthJava is asked, so a deleted element leaves nothing
                ' behind at its place.
                mOutstr = mOutstr.Remove(mmatch.Index, mmatch.Length)
                If AuthJava() Then
                    mOutstr = mOutstr.Insert(mmatch.Index, "<" & iRetag & " content=" & """" & EscapingServices.HTMLEncode(mmatch.Groups.Item(1).Value) & """" & " />")
                End If
                RecordEntry(oCount, mLS, mOutstr, mmatch, iRetag & " " & mmatch.Value)
            End While
            Return mOutstr
        End Function
    End Class

End Namespace
