/*
 * Splices a test statement into the VB and C# base scripts shipped beside the program, compiles
 * and runs one hook against a fresh batch, page or clean-up context, and checks the halt flag,
 * message, document number or error line that comes back. The static constructor sets the
 * configured root to a temp folder with a Customize subfolder before any test runs. ScriptWith
 * inserts the statement right after the first line of Batch_DocumentValidate, so it runs first in
 * that hook.
 */
using ckScripting;
using DraviVo;
using Functions;
using Xunit;

// Scripts shipped beside the program (getBaseScript), compiled by ckScripting.DralanexScripting and run on a real batch.
public class ScriptingTests
{
    static ScriptingTests()
    {
        var root = Path.Combine(Path.GetTempPath(), "Scripting.Tests") + Path.DirectorySeparatorChar;
        Directory.CreateDirectory(root + "Customize");
        string err = "";
        ckConfig.RootPathSet(root, ref err);
    }

    // The first lines of Batch_DocumentValidate in the shipped VB and C# base scripts.
    static readonly Dictionary<string, string> ValidateHook = new()
    {
        ["vb"] = "Function Batch_DocumentValidate(ByRef oDralanexDocument As ThDocument) As Object\n",
        ["c#"] = "public Boolean Batch_DocumentValidate(ref ThDocument oDralanexDocument)\n        {\n",
    };

    /// <summary>
    /// If the hook header is not found, Replace returns the script unchanged and the statement
    /// never runs.
    /// </summary>
    static string ScriptWith(string language, string statement) =>
        DralanexScripting.getBaseScript("DralanexScriptBase", language).Replace(ValidateHook[language], ValidateHook[language] + statement + "\n");

    static bool Fire(string script, string hook, out string haltMsg, out int haltOnDocument)
    {
        // A bare batch whose release instructions carry only the script, passed in as
        // ValidateVBScripting.
        var batch = new ThBatch();
        batch.oThBatchReleaseInstructions = new ckWorksetConfig { ValidateVBScripting = script };
        ThDocument document = new ThDocument();
        ThDocumentPage page = null;
        bool halt = false;
        haltMsg = "";
        haltOnDocument = 0;
        int haltOnPage = 0;
        string haltOnField = "";
        // Returns false when the script halts or fails to compile; for a compile error,
        // haltOnDocument carries the error's line number, as CompileErrorReturnsItsLine checks.
        return batch.ScriptingFire(hook, ref document, ref page, ref halt, ref haltMsg, ref haltOnDocument, ref haltOnPage, ref haltOnField);
    }

    [Theory]
    [InlineData("vb", "bHalt = True : sHaltMsg = \"halted \" & oDralanexDocument.GetType().Name")]
    [InlineData("c#", "bHalt = true; sHaltMsg = \"halted \" + oDralanexDocument.GetType().Name;")]
    public void HookThatSetsHaltStopsTheBatch(string language, string statement)
    {
        Assert.False(Fire(ScriptWith(language, statement), "Batch_DocumentValidate", out var msg, out _));
        // The script builds this message from the document's runtime type, which shows that the
        // hook received the ThDocument passed by ref.
        Assert.Equal("halted ThDocument", msg);
    }

    [Theory]
    [InlineData("vb", "bHalt = True : sHaltMsg = \"halted\" : lHaltOnDoc = 3")]
    [InlineData("c#", "bHalt = true; sHaltMsg = \"halted\"; lHaltOnDoc = 3;")]
    public void HaltDocumentSetByTheScriptReachesTheCaller(string language, string statement)
    {
        Assert.False(Fire(ScriptWith(language, statement), "Batch_DocumentValidate", out _, out var haltOnDocument));
        Assert.Equal(3, haltOnDocument);
    }

    [Theory]
    [InlineData("vb")]
    [InlineData("c#")]
    public void HookAbsentFromTheScriptIsSkipped(string language)
    {
        // No Desktop_ScanningEnd is added to the base script, so firing it must succeed and leave
        // the message empty.
        Assert.True(Fire(ScriptWith(language, ""), "Desktop_ScanningEnd", out var msg, out _));
        Assert.Equal("", msg);
    }

    [Theory]
    [InlineData("vb", "Dim broken As = 1")]
    [InlineData("c#", "int broken = ;")]
    public void CompileErrorReturnsItsLine(string language, string statement)
    {
        var script = ScriptWith(language, statement);
        int line = script.Split('\n').ToList().FindIndex(l => l.Contains(statement)) + 1;
        Assert.False(Fire(script, "Batch_DocumentValidate", out var msg, out var errLine));
        Assert.Equal(line, errLine);
        Assert.NotEqual("", msg);
    }

    // The recognizer reads the template's verdict from bHalt/sHaltMsg after TemplateRecognize returns.
    [Theory]
    [InlineData("vb", "bHalt = False", "bHalt = True : sHaltMsg = \"no match\"")]
    [InlineData("c#", "                bHalt = false;", "bHalt = true; sHaltMsg = \"no match\";")]
    public void TemplateRecognizeVerdictReachesThePage(string language, string shipped, string verdict)
    {
        // The C# shipped line keeps its leading spaces because Replace needs the exact text; the
        // verdict swaps the shipped bHalt = False for a halt with a message.
        var script = DralanexScripting.getBaseScript("DralanexScriptBaseTemplate", language).Replace(shipped, verdict);
        var page = new ThDocumentPage();
        System.Drawing.Bitmap image = null;
        ThImgRecognitionTemplate template = null;
        System.Windows.Forms.RichTextBox editor = null;
        bool halt = false;
        string msg = "";
        // ScriptingExecute returns true even though halt is set: the run itself succeeded, and the
        // verdict travels only in halt and msg.
        Assert.True(page.ScriptingExecute(script, "TemplateRecognize", false, ref image, ref template, ref editor, ref halt, ref msg));
        Assert.True(halt);
        Assert.Equal("no match", msg);
    }

    // Clean-up rule "ExecuteScripting" runs ProcessText of the clean-up script; its oTextStreamOut becomes the text.
    [Theory]
    [InlineData("vb")]
    [InlineData("c#")]
    public void CleanUpRuleRunsProcessText(string language)
    {
        var context = new alreTra.rulesContext { ckPage = new ThDocumentPage() };
        string text = "text in", err = "", candidates = "";
        List<alreTra.ckRuleExecResult> results = null;
        // The shipped clean-up script produces Hello world!, so the assertion shows that its
        // output replaced the input text.
        Assert.True(ThOCRLib.StringCleanUp(ref context, ref text, "", new List<string> { "ExecuteScripting" },
            DralanexScripting.getBaseScript("DralanexScriptBaseCleanUpRules", language), ref err, ref candidates, ref results), err);
        Assert.Equal("Hello world!", text);
    }

    [Fact]
    public void BuiltVbTemplateRunsThroughTheDllRoute()
    {
        // Backslashes are doubled because the path is placed by hand inside a JSON string literal.
        var dll = Path.Combine(AppContext.BaseDirectory, "ckScriptingVB.CaptikaScripting.dll").Replace("\\", "\\\\");
        var descriptor = "{\"DllFilePath\": \"" + dll + "\",\"AsemblyName\":\"ckScriptingVB.CaptikaScripting.DralanexScripting.DralanexScriptCleanUpRules\"}";
        // names and values are parallel lists, so index 2 of values is oTextStreamOut, read back
        // after the call.
        var names = new List<string> { "oTextStreamIn", "oDralanexDocumentPage", "oTextStreamOut" };
        var values = new List<object> { "text in", new ThDocumentPage(), "" };
        bool halt = false;
        string msg = "", field = "", err = "";
        long onDoc = 0, onPage = 0;
        int line = 0;
        Assert.True(DralanexScripting.ExecuteScripting(descriptor, "ProcessText", ref names, ref values, ref halt, ref msg, ref onDoc, ref onPage, ref field, ref err, ref line), err);
        Assert.Equal("Hello world!", values[2]);
    }
}
