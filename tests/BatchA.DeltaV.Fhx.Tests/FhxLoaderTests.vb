Public Class FhxLoaderTests
    Private Const Sample As String = "SCHEMA
 user=""ADMIN"" time=1765534530/* ""12-Dec-2026 10:15:30"" */
{
  VERSION=""14.3""
}
FUNCTION_BLOCK_DEFINITION NAME=""__5C3A1B2D_4E5F6A7B__"" CATEGORY=""Library/Loops""
 user=""ADMIN"" time=1765534530/* ""12-Dec-2026 10:15:30"" */
{
  DESCRIPTION=""Braces { in a string""
  /* a comment with a } brace */
  FUNCTION_BLOCK NAME=""PID1"" DEFINITION=""PID""
  {
  }
}
MODULE_INSTANCE TAG=""TIC-101"" PLANT_AREA=""AREA_A"" {
  DESCRIPTION=""Reactor temperature""
}"

    <Fact>
    Public Sub Load_ReadsTopLevelObjectsFromUtf16File()
        Dim path = FhxFiles.Write(Sample)
        Dim doc = FhxLoader.Load(path)

        Assert.Equal(path, doc.FilePath)
        Assert.Equal(17, doc.Lines.Length)
        Assert.Equal(2, doc.Objects.Count)

        Dim definition = doc.Objects(0)
        Assert.Equal("FUNCTION_BLOCK_DEFINITION", definition.ObjectType)
        Assert.Equal("__5C3A1B2D_4E5F6A7B__", definition.Identifier)
        Assert.Equal({"NAME", "CATEGORY", "user", "time"}, definition.HeaderProperties.Keys)
        Assert.Equal("Library/Loops", definition.HeaderProperties("CATEGORY"))
        Assert.Equal("1765534530", definition.HeaderProperties("time"))
        Assert.Equal(6, definition.StartLine)
        Assert.Equal(14, definition.EndLine)

        Dim moduleInstance = doc.Objects(1)
        Assert.Equal("MODULE_INSTANCE", moduleInstance.ObjectType)
        Assert.Equal("TIC-101", moduleInstance.Identifier)
        Assert.Equal("AREA_A", moduleInstance.HeaderProperties("PLANT_AREA"))
        Assert.Equal(15, moduleInstance.StartLine)
        Assert.Equal(17, moduleInstance.EndLine)
    End Sub

    <Theory>
    <InlineData("A NAME=""X""
{
}
}", "Line 4")>
    <InlineData("A NAME=""X""
{
  B
  {
}", "Line 1")>
    Public Sub Load_UnbalancedBracesThrowWithTheLine(text As String, lineText As String)
        Dim ex = Assert.Throws(Of FormatException)(Function() FhxLoader.Load(FhxFiles.Write(text)))
        Assert.StartsWith(lineText, ex.Message)
    End Sub
End Class
