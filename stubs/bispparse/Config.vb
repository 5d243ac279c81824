' Stand-in for the host program's markup parser settings (com.sap.bi.et.wad.bispparse.Config and
' TagTypes): the flags the template editor sets before it hands template text to
' BISPParseMain.Main, the custom tags it declares, the text service for the messages, and the
' error document the parser fills.

Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace com.sap.bi.et.wad.bispparse

    ''' <summary>
    ''' How the parser treats a declared custom tag.
    ''' </summary>
    Public Enum TagTypes
        ''' <summary>
        ''' No HTML content rule applies to the tag: the parser may not move, merge or drop it. It is
        ''' kept as an element where it stands, with its prefix, and closed where the text closes it.
        ''' </summary>
        not_allowed
    End Enum

    ''' <summary>
    ''' Gives the text of message iKey of message class iMsgClass, or iDefault.
    ''' </summary>
    Public Delegate Function GetTextDelegate(ByVal iMsgClass As String, ByVal iKey As String, ByVal iDefault As String) As String

    ''' <summary>
    ''' The settings of one parse, and its error document.
    ''' </summary>
    Public Class Config

        ''' <summary>
        ''' A tag declared to the parser: iPattern is a tag name in which * stands for any run of
        ''' name characters ("bi:*" declares every tag with the prefix bi). Names match ignoring case.
        ''' </summary>
        Public Class CustomTag
            Public ReadOnly TagType As TagTypes
            Public ReadOnly Pattern As String

            Public Sub New(ByVal iTagType As TagTypes, ByVal iPattern As String)
                TagType = iTagType
                Pattern = iPattern
            End Sub

            ''' <summary>
            ''' True when the tag name iName is one this declaration covers.
            ''' </summary>
            Friend Function Matches(ByVal iName As String) As Boolean
                Dim lRx As String = "^" & Regex.Escape(Pattern).Replace("\*", "[^\s/>]*") & "$"
                Return Regex.IsMatch(iName, lRx, RegexOptions.IgnoreCase)
            End Function
        End Class

        ''' <summary>
        ''' The text service for the parser's messages (message class BISPPARSE); Nothing gives the
        ''' built-in English texts.
        ''' </summary>
        Public mDelegGetText As GetTextDelegate

        ''' <summary>
        ''' RetainTagCasing or KeepTagCasing: tag names are written as the text spells them
        ''' (otherwise in lower case). FixKnownTagCasing: HTML tag names are written in lower case
        ''' even so.
        ''' </summary>
        Public RetainTagCasing As Boolean
        Public KeepTagCasing As Boolean
        Public FixKnownTagCasing As Boolean

        ''' <summary>
        ''' RetainAttributeCasing or KeepAttributeCasing: attribute names are written as the text
        ''' spells them (otherwise in lower case). FixKnownAttributeCasing: on HTML tags, HTML
        ''' attribute names are written in lower case even so.
        ''' </summary>
        Public RetainAttributeCasing As Boolean
        Public KeepAttributeCasing As Boolean
        Public FixKnownAttributeCasing As Boolean

        ''' <summary>
        ''' Adds a generator meta tag to the head.
        ''' </summary>
        Public TidyMark As Boolean = True

        ''' <summary>
        ''' Writes XHTML (well-formed XML: empty tags closed with " /&gt;", attribute values always
        ''' quoted, minimized attributes given their own name as value, script and style text kept in
        ''' CDATA sections). False writes HTML.
        ''' </summary>
        Public xHTML As Boolean

        ''' <summary>
        ''' Images are not inline content. The stand-in never moves inline content into blocks, so it
        ''' writes the same either way.
        ''' </summary>
        Public ImgNotInline As Boolean

        ''' <summary>
        ''' A start tag of a custom tag whose "&gt;" follows white space is an empty tag.
        ''' </summary>
        Public SpaceGTIndicatesEmpty As Boolean

        ''' <summary>
        ''' Drops the document type declaration.
        ''' </summary>
        Public SAPDiscardDocTypeNodes As Boolean

        ''' <summary>
        ''' No warning is given for the use of a declared custom tag.
        ''' </summary>
        Public SuppressKnownCustomTagWarning As Boolean

        ''' <summary>
        ''' A tag with a prefix that no custom tag declaration covers is a problem: a warning when
        ''' the prefix is declared as a namespace (xmlns:prefix), an error otherwise. (In XHTML an
        ''' undeclared prefix is an error anyway.)
        ''' </summary>
        Public CheckPrefixTags As Boolean

        ''' <summary>
        ''' The declared custom tags.
        ''' </summary>
        Public ReadOnly CustomTags As New List(Of CustomTag)

        ''' <summary>
        ''' After a parse: &lt;errors&gt; with one &lt;error line="" col="" severity="Error|Warning"
        ''' key="" msg=""&gt;text&lt;/error&gt; per problem, in text order. line and col are 1-based,
        ''' key names the tag the problem is about ("tag" or "tag name", empty when none), msg is the
        ''' message number.
        ''' </summary>
        Public errxml As New XmlDocument

        Public Sub New()
            errxml.LoadXml("<errors/>")
        End Sub

        ''' <summary>
        ''' The custom tag declaration that covers iName, or Nothing.
        ''' </summary>
        Friend Function FindCustomTag(ByVal iName As String) As CustomTag
            For Each lTag As CustomTag In CustomTags
                If lTag.Matches(iName) Then Return lTag
            Next
            Return Nothing
        End Function

    End Class

End Namespace
