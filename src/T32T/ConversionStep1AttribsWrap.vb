' Moves attribute values out of start tags into child bi:jspattribute elements placed right after
' the tag. Execute makes seven passes through DoRegEx. The first three handle SAP_BW_URL values in
' double quotes, single quotes and without quotes, the next three do the same for SAP_BW_TEXT, and
' the last handles JSP <%...%> values, marked style="noquotes". Each pass repeats until its
' pattern no longer matches, and a final text replace tidies the doubled slash that self-closing
' values leave.
Imports com.sap.bi.et.common.BExTextServices
Imports System.ComponentModel.TypeConverter
Imports com.sap.bi.et.common.BExControls.TreeViewCached
Imports com.sap.bi.et.common.BExXMLServices
Imports System.Drawing.Drawing2D
Imports com.sap.bi.et.wad.pageobjects.XSLServices
Imports com.sap.bi.et.common.appl.Log.Debug
Imports System.Text.RegularExpressions
Imports CONVERSIONLOG

Namespace T32T

    Friend Class ConversionStep1AttribsWrap

        Inherits ConversionStep

        Sub New(ByVal iNo As Integer _
                    , ByVal idtaSteplist As CONVERSIONLOG.CONVERSIONSTEPDataTable _
                    , ByVal iTraceSW As System.Diagnostics.TraceSwitch)

            Me.Init(iNo, "STEP1ATTRIB", idtaSteplist, iTraceSW)

        End Sub

        Friend Overrides Function Execute() As Boolean
            ' State is Initial while the passes run and becomes Executed only at the end.
            oState = IWADConversion.EnumState.Initial
            Me.ResetList()

            Dim lstrippedString As String = oTextIn

            Dim s1 As String = "(\s*)([A-Z0-9a-z]+)=""<SAP_BW_URL((.(?!>))*.?)>""(\s*(([^>](?!%>))*))>"
            Dim s2 As String = "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_URL$3/></bi:jspattribute>"
            lstrippedString = DoRegEx(lstrippedString, s1, s2)
            lstrippedString = DoRegEx(lstrippedString, "(\s*)([A-Z0-9a-z]+)='<SAP_BW_URL((.(?!>))*.?)>'(\s*(([^>](?!%>))*))>", "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_URL$3/></bi:jspattribute>")
            lstrippedString = DoRegEx(lstrippedString, "(\s*)([A-Z0-9a-z]+)=<SAP_BW_URL((.(?!>))*.?)>(\s*(([^>](?!%>))*))>", "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_URL$3/></bi:jspattribute>")
            s1 = "(\s*)([A-Z0-9a-z]+)=""<SAP_BW_TEXT((.(?!>))*.?)>""(\s*(([^>](?!%>))*))>"
            s2 = "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_TEXT$3/></bi:jspattribute>"
            lstrippedString = DoRegEx(lstrippedString, s1, s2)
            lstrippedString = DoRegEx(lstrippedString, "(\s*)([A-Z0-9a-z]+)='<SAP_BW_TEXT((.(?!>))*.?)>'(\s*(([^>](?!%>))*))>", "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_TEXT$3/></bi:jspattribute>")
            lstrippedString = DoRegEx(lstrippedString, "(\s*)([A-Z0-9a-z]+)=<SAP_BW_TEXT((.(?!>))*.?)>(\s*(([^>](?!%>))*))>", "$1$5>" & "<bi:jspattribute name=""$2""><SAP_BW_TEXT$3/></bi:jspattribute>")
            ' For example, <A href="x" target=<%=host%> alt="y"> becomes <A href="x"
            ' alt="y"><bi:jspattribute style="noquotes" name="target"><%=host%></bi:jspattribute>.
            ' Here $1 keeps the space before the name, $5 keeps the rest of the tag, and group 3
            ' is the code between <% and %>.
            lstrippedString = DoRegEx(lstrippedString, "(\s*)([A-Z0-9a-z]+)=<%((.(?!%>))*.?)%>(\s*(([^>](?!%>))*))>", "$1$5>" & "<bi:jspattribute style=""noquotes"" name=""$2""><%$3%></bi:jspattribute>")
            ' <bi:objectList anyother="5"  > --> <bi:objectList>  <bi:jspattribute name="anyother">4</bi:jspattribute> </bi:objectList> 
            ' <A href="swiss.jsp" target="_top" alt="swiss air" > <img src="images/swiss.gif"/> <bi:jspattribute style="noquotes" name="target"><%=host%></bi:jspattribute>
            lstrippedString = lstrippedString.Replace("//></bi:jspattribute", "/></bi:jspattribute")
            ' A value such as <SAP_BW_URL x/> leaves $3 ending in a slash, so the replacement
            ' writes //> before the closing tag; the Replace above turns that back into />.
            oTextOut = lstrippedString
            oState = IWADConversion.EnumState.Executed
            Return True
        End Function


        Private Sub RecordEntry(ByVal iCount As Integer, ByVal lPrior As String, ByVal lStep As String _
                                    , ByVal iMatch As Match, ByVal iComment As String)
            Dim mLC As Integer
            Dim mCC As Integer
            ' Line and column come from the rewritten text at the match index; text before that
            ' index is the same in both versions.
            Index2LinePos(lStep, iMatch.Index, mLC, mCC)
            RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, iComment, iMatch.Index _
                       , mLC, mCC, iMatch.Length, lPrior, lStep, iMatch.Value)
        End Sub

        Private Function DoRegEx(ByVal iInput As String, ByVal iInpat As String, ByVal iRepat As String) As String
            Dim mInRegEx As Regex = New Regex(iInpat)
            Dim mOutstr As String = iInput
            Dim ctr As Integer = 0
            ' Each turn rewrites only the first match and moves that attribute out of its tag. The
            ' loop stops when none is left or after cEndlesslimit turns.
            While (mInRegEx.Matches(mOutstr).Count > 0) And (ctr < cEndlesslimit)
                ctr += 1
                Dim mmatch As Match = mInRegEx.Match(mOutstr, 0)
                oCount += 1
                Dim mLS As String = mOutstr
                mOutstr = mInRegEx.Replace(mOutstr, iRepat, 1, 0)
                RecordEntry(oCount, mLS, mOutstr, mmatch, "bi:jspattribute & " & mmatch.Value)
            End While
            Return mOutstr
        End Function


    End Class
End Namespace
