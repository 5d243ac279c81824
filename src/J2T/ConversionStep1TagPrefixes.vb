Option Explicit On 

Imports System.Text.RegularExpressions

Imports com.sap.bi.et.common

Namespace J2T
    ''''' <summary> List and hide attributes if not done so far
    ''''' Purpose:
    ''''' find all prefixes and store them in a hashtable, then step2 template tags are validated if they are allowed or not
    ''''' </summary>
    ''''' <remarks>From JSP 1.2 Spec 
    ''''' The taglib directive is used to declare a tag library to be imported into the 
    ''''' Web application and available for use in the current JSP page. 
    ''''' The syntax is as follows: 
    ''''' <%@ taglib uri=”uri” prefix=”string” %> 
    ''''' The required uri attribute refers to an absolute or relative URI that identifies 
    ''''' the location of the Tag Library Descriptor we are defining. 
    ''''' The required prefix attribute specifies the string that distinguishes the custom 
    ''''' actions defined in the associated tag library when applied in the current page. 
    ''''' Custom actions are used in the custom tags in the form: 
    ''''' <prefixA: actionName> ...  </prefixA: actionName> </prefixC: leaf/>
    ''''' where actionName specifies the simple name defined for that action in the TLD 
    ''''' file corresponding to the taglib uri. 
    ''''' In other words, a custom action is identified by both its prefix and its action 
    ''''' name. 
    ''''' The prefix must begin with a letter and cannot be one of “jsp”, “jspx”, “java”, 
    ''''' “javax”, “servlet”, “sun”, or “sunw” as they are reserved for future use by the 
    ''''' specification. The prefix xml is reserved and may not be used. 
    ''''' For convenience, the syntax of the tag library refers to TagLibraryURI and 
    ''''' TagPrefix as symbolic representations for the string passed in the required 
    ''''' uri attribute and the string passed in the required prefix attribute defined above. 
    ''''' A tag library is therefore typically identified by both its TagLibraryURI and 
    ''''' TagPrefix. See the section called Core Syntax and Semantics on page 7-15 for the 
    ''''' core syntax and semantics of the taglib directive. 
    ''''' The tag element descibed in Section 7.4.1, Tag Library Descriptor Root 
    ''''' Element, on page 30, is an optional attribute that specifies a location where the tag 
    ''''' may be used when authoring a JSP page. </remarks>
    Friend Class ConversionStep1TagPrefixes
        Inherits ConversionStep

        ''' <summary>
        ''' Maps each declared prefix to its taglib URI. It is filled by Execute and read by later
        ''' steps. StringDictionary keys are stored lowercase.
        ''' </summary>
        Friend JSPPrefixes As New System.Collections.Specialized.StringDictionary

        Friend Sub New(ByVal iNo As Integer, ByVal idtaSteps As CONVERSIONLOG.CONVERSIONSTEPDataTable, ByVal iTraceSW As TraceSwitch)

            Init(iNo, "STEP1PREFIXES", idtaSteps, iTraceSW)
        End Sub

        Friend Overrides Function Execute() As Boolean
            ResetList()

            ' Cleared so a rerun starts empty. A prefix the page declares twice, compared without
            ' case, keeps the uri of its last declaration.
            JSPPrefixes.Clear()

            Dim lStep As String = oTextIn
            Dim LInpat As String
            Dim lRegEx As Regex
            'This is the syntax since JSP spec 1.2
            '<%@ taglib uri=”uri” prefix=”string” %>
            LInpat = "<%@\s*taglib\s+uri=[""']([^""']*)[""']\s+prefix=[""']([^""']*)[""'].*?%>"
            lRegEx = New Regex(LInpat, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim lMatch As Match
            lMatch = lRegEx.Match(oTextIn)
            While Not (lMatch Is Nothing) AndAlso lMatch.Success
                JSPPrefixes(lMatch.Groups(2).Value) = lMatch.Groups(1).Value
                Dim lLine, lPos As Integer
                BExTextServices.Index2LinePos(lStep, lMatch.Index, lLine, lPos)
                RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, "Prefix " & lMatch.Groups(2).Value & """  typelib=""" & lMatch.Groups(1).Value & """", lMatch.Index, lLine, lPos, lMatch.Length, oTextIn, oTextIn, lMatch.Value)
                lMatch = lMatch.NextMatch
            End While

            'This was the syntax before JSP spec 1.2
            '<%@ prefix=”string” taglib uri=”uri” %>
            LInpat = "<%@\s*prefix=[""']([^""']*)[""']\s+taglib\s+uri=[""']([^""']*)[""'].*?%>"
            lRegEx = New Regex(LInpat, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            lMatch = lRegEx.Match(oTextIn)
            While Not (lMatch Is Nothing) AndAlso lMatch.Success
                JSPPrefixes(lMatch.Groups(1).Value) = lMatch.Groups(2).Value
                Dim lLine, lPos As Integer
                BExTextServices.Index2LinePos(lStep, lMatch.Index, lLine, lPos)
                RecordStep(oTraceSW, IWADConversionStep.EnumStepState.OK, "Prefix " & lMatch.Groups(1).Value & """  typelib=""" & lMatch.Groups(2).Value & """", lMatch.Index, lLine, lPos, -1, oTextIn)
                lMatch = lMatch.NextMatch
            End While

            oState = IWADConversion.EnumState.Executed
            ' The text passes through unchanged; this step only collects prefixes.
            oTextOut = oTextIn
            Return True
        End Function

    End Class
End Namespace
