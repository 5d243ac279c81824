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
    ''' <summary>
    ''' Rewrites the short directive form &lt;%@ name ... %&gt; into the XML form
    ''' &lt;jsp:directive.name ... /&gt;. The kinds covered are tag, attribute, variable, page,
    ''' include and taglib.
    ''' </summary>
    Friend Class ConversionStepJSPDirectives
        Inherits ConversionStep

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                             , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "JSPDIRECTIVES", idtaSteplist, iTraceSW)
        End Sub
        Friend Overrides Function Execute() As Boolean
            Me.ResetList()
            Dim Result As Boolean 'Is Initialized to false by compiler
            Dim lTextinStripped As String = oTextIn 'No Stripping yet
            ' <%@ tag description="Atomic Test Tag 1 Line 1 with a space to ease debugging" %>
            '           ------------------------directive element-----------------------
            ' <%@ attribute name="name" type="java.lang.String"%>
            ' <%@ attribute name="capital" type="java.lang.String"%>
            ' <jsp:directive.tag   description="Atomic Test Tag 3 Line 1 " />
            '<jsp:directive.attribute  name="name"  type="java.lang.String" />
            Dim s1 As String = "(?s)<%@\s*tag\s(.*?)(?=%>)%>"
            ' The capture keeps the space before %>. For example, <%@ page import="x" %> becomes
            ' <jsp:directive.page import="x"  /> with two spaces. With (?s) "." crosses line
            ' breaks, so a directive may span lines; the lazy capture ends at its own %>, so a
            ' second directive on the same line stays a directive of its own.
            Dim s2 As String = "<jsp:directive.tag $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)

            s1 = "(?s)<%@\s*attribute\s+(.*?)(?=%>)%>"
            s2 = "<jsp:directive.attribute $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)

            s1 = "(?s)<%@\s*variable\s+(.*?)(?=%>)%>"
            s2 = "<jsp:directive.variable $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)

            s1 = "(?s)<%@\s*page\s+(.*?)(?=%>)%>"
            s2 = "<jsp:directive.page $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)

            s1 = "(?s)<%@\s*include\s+(.*?)(?=%>)%>"
            s2 = "<jsp:directive.include $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)

            s1 = "(?s)<%@\s*taglib\s+(.*?)(?=%>)%>"
            s2 = "<jsp:directive.taglib $1 />"
            lTextinStripped = DoRegEx(lTextinStripped, s1, s2)
            ' Success is reported through State, which is what the converter reads, and returned.
            oTextOut = lTextinStripped
            oState = IWADConversion.EnumState.Executed
            Return True
        End Function


        ''' <summary>
        ''' The match index refers to the text before replacement, but the replacement starts at
        ''' that same index. Line and column are therefore taken from the new text and point at the
        ''' start of the inserted element.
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
        ''' Replaces one match per pass, so every rewrite gets its own log row with before and after
        ''' text. At most 100 passes run per pattern, and any matches beyond that stay unchanged.
        ''' oCount keeps counting across all patterns of the step.
        ''' </summary>
        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim mInRegEx As Regex = New Regex(iInpat)
            Dim mOutstr As String = iInput
            Dim ctr As Integer = 0
            While (Regex.Matches(mOutstr, iInpat).Count > 0) And (ctr < cEndlesslimit)
                ctr += 1
                Dim mmatch As Match = mInRegEx.Match(mOutstr, 0)
                oCount += 1
                Dim mLS As String = mOutstr
                mOutstr = mInRegEx.Replace(mOutstr, iRepat, 1, 0)
                RecordEntry(oCount, mLS, mOutstr, mmatch, iRepat & " " & mmatch.Value)
            End While
            Return mOutstr
        End Function
    End Class

End Namespace
