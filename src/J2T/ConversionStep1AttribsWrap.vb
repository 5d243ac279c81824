Option Explicit On 

Imports System.Text.RegularExpressions

Imports com.sap.bi.et.common

Imports BExCommon

Namespace J2T
    ''''' <summary>Variables are not masked before reaching the JSPHandler
    ''''' y s y n t a x   :   <TAG %variable%> replace by <TAG>=<%variable%><TAG>
    ''''' real exampels  :  
    ''''' <DIV þvar should be <DIV þvar
    ''''' <div class=<%= pcClass%> == <div class="<%= pcclass%>">' 
    ''''' <div class="<%= pcClass%>" > remains
    ''''' <div class='<%= pcClass%>' > remains
    ''''' <div class='<%= pcClass%>'>
    ''''' <div class="<%= pcClass%>"> remains <tag2 ..... />
    Friend Class ConversionStep1AttribsWrap
        Inherits ConversionStep

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)

            Init(iNo, "STEP1ATTRIB", idtaSteplist, iTraceSW)
        End Sub

        ''' <summary>
        ''' Patterns run in order: double-quoted, single-quoted, then unquoted attribute values. An
        ''' attribute whose value is one &lt;% %&gt; expression is moved out of the tag into a
        ''' bi:jspattribute element placed right after the tag's '&gt;'. Example: &lt;div
        ''' class="&lt;%= c %&gt;"&gt; becomes &lt;div &gt;&lt;bi:jspattribute
        ''' name="class"&gt;&lt;%= c %&gt;&lt;/bi:jspattribute&gt;.
        ''' </summary>
        Friend Overrides Function Execute() As Boolean
            ResetList()

            Dim lSuccess As Boolean
            Dim lStep As String = oTextIn
            Dim lInpat As String

            'Masking attributes for bringing them into the bi:jspattribute tags

            '<div var="<%= iclass %>name1="<%= ivalue1%>" name2='<%= ivalue2%>'>
            lInpat = "(\s*)([A-Z0-9a-z]+)=""<%((.(?!%>))*.?)%>""(\s*(([^>](?!%>))*))>"
            lStep = DoRegEx(lStep, lInpat, "$1$5><bi:jspattribute name=""$2""><%$3%></bi:jspattribute>")

            '<div var='<%= iclass %>'
            lInpat = "(\s*)([A-Z0-9a-z]+)='<%((.(?!%>))*.?)%>'(\s*(([^>](?!%>))*))>"
            lStep = DoRegEx(lStep, lInpat, "$1$5><bi:jspattribute name=""$2""><%$3%></bi:jspattribute>")

            'Masking unquoted attributes
            '<div var= <%= iclass %>
            lInpat = "(\s*)([A-Z0-9a-z]+)=<%((.(?!%>))*.?)%>(\s*(([^>](?!%>))*))>"
            lStep = DoRegEx(lStep, lInpat, "$1$5><bi:jspattribute style=""noquotes"" name=""$2""><%$3%></bi:jspattribute>")

            oTextOut = lStep
            oState = IWADConversion.EnumState.Executed
            lSuccess = True
            Return lSuccess
        End Function

        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String, ByVal iMatch As Match, ByVal iComment As String)
            Dim lLine, lPos As Integer

            BExTextServices.Index2LinePos(lStep, iMatch.Index, lLine, lPos)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index, lLine, lPos, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim lRegEx As Regex
            Dim lMatch As Match
            Dim lStep As String
            Dim lPrior As String
            Dim lCount As Integer

            lStep = iInput
            lCount = 0 'safety when Endless loop, even when the match does not consider the replacement text
            lRegEx = New Regex(iInpat)
            ' Each pass replaces only the first match, searching again from the start. A tag with
            ' several such attributes therefore loses one per pass, at most 100 passes per
            ' pattern.
            While lRegEx.Matches(lStep).Count > 0 And lCount < cEndlesslimit
                lCount += 1
                lMatch = lRegEx.Match(lStep, 0)
                oCount += 1
                lPrior = lStep
                lStep = lRegEx.Replace(lStep, iRepat, 1, 0)
                RecordEntry(oCount, lPrior, lStep, lMatch, "bi:jspattribute & " & lMatch.Value)
            End While
            Return lStep
        End Function

    End Class
End Namespace
