Imports Xunit
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.conv
Imports com.sap.bi.et.wad.pageobjects

Public Class ParseErrorsTests

    ''' <summary>
    ''' The error pane lists the parser's errors; picking one raises GotoLine with its place, tag
    ''' key and text, which the editor moves its caret to.
    ''' </summary>
    <Fact>
    Public Sub PickingAnErrorRaisesGotoLine()
        com.sap.bi.et.common.BExTrace.TrcBatch.Level = TraceLevel.Error
        Dim lErrors As New BExXMLDoc
        lErrors.LoadXml("<errors><error line=""1"" col=""2"" severity=""Warning"" key="""">first</error>" &
                        "<error line=""3"" col=""5"" severity=""Error"" key=""bi:item ITEM_1"">second</error></errors>")
        Using lPane As New WADctlConversionParseErrors
            Dim lArgs As WebTemplate.GotoLineEventArgs = Nothing
            AddHandler lPane.GotoLine, Sub(iArgs As WebTemplate.GotoLineEventArgs) lArgs = iArgs
            lPane.SetErrors(lErrors)

            Assert.True(lPane.BExBrowserInplace1.PickEntry(1))

            Assert.NotNull(lArgs)
            Assert.Equal(3, lArgs.Row)
            Assert.Equal(5, lArgs.Col)
            Assert.Equal("bi:item ITEM_1", lArgs.Key.KeyString)
            Assert.Equal("second", lArgs.str)
        End Using
    End Sub

End Class
