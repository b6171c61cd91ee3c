/*
 * Compiles and runs a user-supplied script function against host document objects, then reports
 * the script's halt state back to the caller. Both ExecuteScripting overloads are entry points and
 * end in ExecuteScript. The list overload first names each object by its runtime type. The
 * named-list overload skips any script that does not mention the function. ExecuteScript copies
 * the named inputs into a Globals holder and obtains an assembly, either from a JSON header that
 * names a prebuilt DLL or by compiling C# or VB source with Roslyn into a GUID-named DLL that is
 * cached by source text. It then binds the method's parameters by name from Globals, invokes it,
 * and reads public fields back from the instance into the ref outputs.
 */
using DraviVo;
using DraviVo.ThImgOps;
using MelnoRo;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Emit;
using Microsoft.CodeAnalysis.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ckScripting
{
    /// <summary>
    /// The only shared state is the static source-text cache, which lives for the whole process and
    /// is guarded by locking on the dictionary itself.
    /// </summary>
    public static class DralanexScripting
    {
        /// <summary>
        /// Builds the path as the base directory, a backslash, then name, a dot and language. For
        /// example, name "Default" and language "vb" reads Default.vb from that folder. Any
        /// exception, such as a missing file, is swallowed and the literal text "Error" is
        /// returned, so callers must compare against that string instead of catching.
        /// </summary>
        public static string getBaseScript(string name, string language)
        {
            try
            {
                return File.ReadAllText(AppContext.BaseDirectory + @"\" + name + "." + language);
            }
            catch (Exception ex)
            {
                return @"Error";
            }
        }

        /// <summary>
        /// Maps the generated class name (a GUID string that is also the DLL file name under
        /// Customize) to the exact source text compiled into it. Entries are added only after a
        /// successful emit, and the shown code never removes any.
        /// </summary>
        private static Dictionary<string, string> scriptingDictionary = new Dictionary<string, string>();
        /// <summary>
        /// InputObjectName and InputObject are parallel lists: the i-th name labels the i-th
        /// object. Returns true when the script returns true, or when the type has no method named
        /// scriptFunction. Returns false on a mapping, compile, load or invoke failure, or when the
        /// script returns false.
        /// </summary>
        public static bool ExecuteScript(String scriptCode, String scriptFunction,
                                         List<string> InputObjectName, List<object> InputObject, 
                                         ref bool bHalt, ref string sHaltMsg, ref long lHaltOnDoc, ref long lHaltOnPage, ref string sHaltOnField,
                                         ref string errMsg, ref int iErrLineNumber)

        {
            try
            {
                Assembly assembly;
                Type type = null;
                Object typeInstance = null;

                Globals globals = new Globals();

                int i = 0;
                if (InputObjectName == null) InputObjectName = new List<string>();
                if (InputObject == null) InputObject = new List<object>();

                // Names are matched case-sensitively, and an unknown name is skipped while i still
                // advances, so positions stay aligned. If a name repeats, the later object wins. A
                // name without a matching object raises an out-of-range exception, and an object
                // of the wrong type raises an invalid cast; both land in the general catch and
                // return false.
                foreach (string objectName in InputObjectName)
                {
                    switch (objectName)
                    {
                        case "ObdeRo": //Backward Compatible
                            globals.oObdeRo = InputObject[i];
                            break;
                        case "oObdeRo":
                            globals.oObdeRo = InputObject[i];
                            break;
                        case "oDralanexBatch":
                            globals.oDralanexBatch = (ThBatch)InputObject[i];
                            break;
                        case "oDralanexDocument":
                            globals.oDralanexDocument = (ThDocument)InputObject[i];
                            break;
                        case "oDralanexDocumentPage":
                            globals.oDralanexDocumentPage = (ThDocumentPage)InputObject[i];
                            break;
                        case "oDralanexDocumentViewer":
                            globals.oDralanexDocumentViewer = (ThDocumentViewer)InputObject[i];
                            break;
                        case "iDralanexDocumentOrder":
                            // This unboxes, so the object must be a boxed int exactly; a boxed
                            // long, for example, throws.
                            globals.iDralanexDocumentOrder = (int)InputObject[i];
                            break;
                        case "oDralanexField":
                            globals.oDralanexField = (ThField)InputObject[i];
                            break;
                        case "oVisualFieldObj":
                            globals.oVisualFieldObj = InputObject[i];
                            break;
                        case "oTextStreamIn":
                            globals.oTextStreamIn = (string)InputObject[i];
                            break;
                        case "oTextStreamOut":
                            globals.oTextStreamOut = (string)InputObject[i];
                            break;
                        case "oRecoTemplate":
                            globals.oRecoTemplate = (DraviVo.ThImgRecognitionTemplate)InputObject[i];
                            break;
                        case "oBitmap":
                            globals.oBitmap = InputObject[i];
                            break;
                        case "oXMLDOCWebServiceResult":
                            // This name fills the same slot as oTextStreamIn, so if both names are
                            // passed, the one later in the list wins.
                            globals.oTextStreamIn = (string)InputObject[i];
                            break;
                        case "oDralanexReleaseInstructions":
                            // Preferimos el nuevo tipo; si por compat llega ckWorksetConfig, lo adaptamos
                            var obj = InputObject[i];
                            // A null object leaves the field null and the loop continues. Only a
                            // non-null object of any other type stops the call.
                            if (obj is ThBatchReleaseInstructions ri1)
                            {
                                globals.oDralanexReleaseInstructions = ri1;
                            }
                            else if (obj is ckWorksetConfig ri2)
                            {
                                globals.oDralanexReleaseInstructions = new ThBatchReleaseInstructions(ri2);
                            }
                            else if (obj != null)
                            {
                                errMsg = scriptFunction + " Err: oDralanexReleaseInstructions de tipo inesperado: " + obj.GetType().FullName;
                                return false;
                            }
                            break;
                    }
                    i++;
                }

                String scriptFqn = "";
                String assemblyScriptFqn = "";
                String scriptClassName = "";

                // JSON header mode parses only the text up to the first closing brace, so the
                // header must be a flat object. The key spelled "AsemblyName" holds the type name
                // to instantiate, not an assembly name. If the DLL path does not exist, the call
                // returns false, so this mode never reaches compilation below.
                if (scriptCode.StartsWith("{"))
                {
                    JObject jObject = (JObject)JsonConvert.DeserializeObject(scriptCode.Substring(0, scriptCode.IndexOf("}") + 1));
                    assemblyScriptFqn = jObject.SelectToken("DllFilePath").Value<String>();
                    if (File.Exists(assemblyScriptFqn) == false)
                    {
                        errMsg = scriptFunction + " Err: Scripting dll not found: " + assemblyScriptFqn;
                        return false;
                    }
                    scriptClassName = jObject.SelectToken("AsemblyName").Value<String>();
                }
                else
                {
                    // The cache is keyed by generated class name and searched by value, so reuse
                    // only happens when the source text is identical character for character; any
                    // whitespace change compiles a new library. This read is under the same lock
                    // taken for writes.
                    lock (scriptingDictionary)
                    {
                        // This is a linear scan over every cached entry. A hit rebuilds the DLL
                        // path from the currently configured root, using the GUID key as the file
                        // name.
                        foreach (KeyValuePair<string, string> kp in scriptingDictionary)
                        {
                            if (kp.Value == scriptCode)
                            {
                                scriptClassName = kp.Key;
                                assemblyScriptFqn = Path.Combine(Functions.ckConfig.RootPathGet(), "Customize", kp.Key + ".dll");
                                break;
                            }
                        };
                    }
                }

                // The path is still empty only in source mode after a cache miss.
                if (assemblyScriptFqn == "")
                {
                    // One GUID string serves as the compilation's assembly name, the DLL file name
                    // and the cache key.
                    Guid dllName = Guid.NewGuid();
                    scriptClassName = dllName.ToString();
                    assemblyScriptFqn = Path.Combine(Functions.ckConfig.RootPathGet(), "Customize", dllName.ToString() + ".dll");

                    var draviVoCA = Path.Combine(AppContext.BaseDirectory, "DraviVo.dll");

                    // Only text that starts exactly with "using" (case-sensitive, with no leading
                    // whitespace or comment) compiles as C#; everything else compiles as VB.
                    string language = "VB";
                    if (scriptCode.StartsWith("using")) language = "C#";

                    // This is the folder of the core library, used below to probe for fixed file
                    // names.
                    string assemblyPath = Path.GetDirectoryName(typeof(object).Assembly.Location);

                    var references = new List<MetadataReference>();
                    // The host's trusted platform assemblies are referenced so the script sees the
                    // same framework the application runs on (on .NET Framework/Mono, which has no
                    // such list, the assemblies loaded in the host).
                    var trustedAssemblies = ((string)AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES") ?? string.Join(Path.PathSeparator.ToString(), AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).Select(a => a.Location))).Split(Path.PathSeparator);

                    // 2) Añadir todos esos ensamblados al compilador
                    foreach (var path in trustedAssemblies)
                    {
                        // porque puede haber paths vacíos por split
                        if (File.Exists(path))
                        {
                            // The existence check drops the empty entries produced by the split,
                            // including the empty locations of in-memory assemblies.
                            references.Add(MetadataReference.CreateFromFile(path));
                        }
                    }


                    // DraviVo.dll from the base directory is added so scripts can use the host's
                    // document types. If the file is missing, CreateFromFile throws and the
                    // general catch returns false.
                    var dralanexReference = MetadataReference.CreateFromFile(draviVoCA);
                    references.Add(dralanexReference);

                    // These are also listed in the trusted set; adding them again repeats
                    // references already present. Each runtime has only some of them (Facades and
                    // Microsoft.VisualBasic: .NET Framework/Mono; System.Private.CoreLib: .NET).
                    foreach (var name in new[] { "System.Runtime.dll", "Facades/System.Runtime.dll", "mscorlib.dll", "System.Private.CoreLib.dll", "Microsoft.VisualBasic.dll" })
                        if (File.Exists(Path.Combine(assemblyPath, name))) references.Add(MetadataReference.CreateFromFile(Path.Combine(assemblyPath, name)));


                    // The C# and VB branches differ only in parser and options. Each emits
                    // straight to the target path and caches the source text only on success.
                    if (language == "C#")
                    {
                        var tree = CSharpSyntaxTree.ParseText(scriptCode);
                        var compilation = CSharpCompilation.Create(scriptClassName)
                                                            .WithOptions(new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary))
                                                            .AddReferences(references)
                                                            .AddSyntaxTrees(tree);

                        EmitResult result = compilation.Emit(assemblyScriptFqn);
                        if (!result.Success)
                        {
                            // Only the first error diagnostic is reported. Roslyn lines are
                            // zero-based, so an error on the third source line yields 2 + 1 = 3. A
                            // failed emit's file is deleted, so no partial DLL stays under
                            // Customize.
                            Diagnostic diag = result.Diagnostics.Where(diag => diag.Severity == DiagnosticSeverity.Error).FirstOrDefault();
                            errMsg = diag.GetMessage();
                            iErrLineNumber = diag.Location.GetLineSpan().StartLinePosition.Line + 1;
                            if (File.Exists(assemblyScriptFqn)) File.Delete(assemblyScriptFqn);
                            return false;
                        }
                        else
                        {
                            lock (scriptingDictionary)
                            {
                                // The lookup and this insert take the lock separately. Two calls
                                // compiling the same text at once therefore each produce their own
                                // DLL and cache entry, and later lookups use whichever entry the
                                // enumeration meets first.
                                scriptingDictionary.Add(scriptClassName, scriptCode);
                            }
                        }
                    }
                    else
                    {
                        // VB is compiled with Option Strict off, which allows late binding and
                        // implicit narrowing. Option Infer is on, and Option Explicit is on, so
                        // every variable must be declared.
                        var tree = VisualBasicSyntaxTree.ParseText(scriptCode);
                        var compilation = VisualBasicCompilation.Create(scriptClassName)
                                                                .WithOptions(new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary
                                                                                          , scriptClassName: "Script"
                                                                                          , optionStrict: OptionStrict.Off
                                                                                          , optionInfer: true
                                                                                          , optionExplicit: true))
                                                                .AddReferences(references)
                                                                .AddSyntaxTrees(tree);

                        EmitResult result = compilation.Emit(assemblyScriptFqn);
                        if (!result.Success)
                        {
                            Diagnostic diag = result.Diagnostics.Where(diag => diag.Severity == DiagnosticSeverity.Error).FirstOrDefault();
                            errMsg = diag.GetMessage();
                            iErrLineNumber = diag.Location.GetLineSpan().StartLinePosition.Line + 1;
                            if (File.Exists(assemblyScriptFqn)) File.Delete(assemblyScriptFqn);
                            return false;
                        }
                        else
                        {
                            lock (scriptingDictionary)
                            {
                                scriptingDictionary.Add(scriptClassName, scriptCode);
                            }
                        }
                    }
                }

                // JSON mode resolves the class named in the header. Source mode expects the
                // compiled code to define DralanexScripting.DralanexScript.
                if (scriptCode.StartsWith("{"))
                {
                    var assemblyFilename = Path.GetFileNameWithoutExtension(assemblyScriptFqn);
                    var assemblyName = new AssemblyName(assemblyFilename);

                    // Find existing instance (from Dralanex main) if any
                    Assembly alreadyLoadedAssembly = null;
                    // Membership is exact string equality on Location, so a path written with
                    // different case or separators is not recognised as already loaded.
                    HashSet<string> loadedAssemblyPaths = new HashSet<string>(
                                AppDomain.CurrentDomain.GetAssemblies()
                                       .Where(a => !a.IsDynamic)
                                       .Select(a => a.Location));
                    if (loadedAssemblyPaths.Contains(assemblyScriptFqn)) alreadyLoadedAssembly = Assembly.LoadFrom(assemblyScriptFqn);

                    // If the file is already loaded from that path, the assembly is fetched by its
                    // simple name (the file name without extension); otherwise it is loaded from
                    // the path.
                    if (alreadyLoadedAssembly != null)
                    {
                        assembly = Assembly.Load(assemblyName);
                    }
                    else
                    {
                        assembly = Assembly.LoadFrom(assemblyScriptFqn);
                    }

                    // If the full name is not found, everything up to and including the first dot
                    // is removed and the lookup is retried. For example, "Plugins.Tools.Cls" is
                    // retried as "Tools.Cls". A name with no dot gives IndexOf -1 + 1 = 0, so the
                    // same name is tried again.
                    type = assembly.GetType(scriptClassName);
                    if (type == null)
                    {
                        type = assembly.GetType(scriptClassName.Substring(scriptClassName.IndexOf(".") + 1));
                        typeInstance = assembly.CreateInstance(scriptClassName.Substring(scriptClassName.IndexOf(".") + 1));
                    }
                    else
                    {
                        typeInstance = assembly.CreateInstance(scriptClassName);
                    }
                }
                else
                {
                    // A cache hit loads the same GUID-named file again through LoadFrom.
                    assembly = Assembly.LoadFrom(assemblyScriptFqn);
                    type = assembly.GetType("DralanexScripting.DralanexScript");
                    typeInstance = assembly.CreateInstance("DralanexScripting.DralanexScript");
                }

                if (type == null)
                {
                    errMsg = "Type of the assembly could not be resolved on script code!";
                    return false;
                }

                // GetMethods returns public instance and static methods, including inherited ones,
                // and this match is case-sensitive even though the prefilter in the named overload
                // ignores case.
                var methods = type.GetMethods().Where(methodInfo => methodInfo.Name == scriptFunction);
                if (methods.Any())
                {
                    // Among overloads, one declared on the type itself is preferred over an
                    // inherited one. When several are declared, the first one reflection returns
                    // is used.
                    var methodInfo = methods.FirstOrDefault(mi => mi.DeclaringType == type) ?? methods.First();

                    // Arguments are matched only by parameter name, never by position or type. A
                    // parameter whose name is not listed below receives null.
                    var parameterInfos = methodInfo.GetParameters();
                    object[] parameters = new object[parameterInfos.Length];

                    i = 0;
                    foreach (ParameterInfo pInfo in parameterInfos)
                    {
                        switch (pInfo.Name)
                        {
                            // Both the old unprefixed name and the prefixed name are bound here.
                            case "ObdeRo":
                            case "oObdeRo":
                                parameters[i] = globals.oObdeRo;
                                break;
                            case "oDralanexBatch":
                                parameters[i] = globals.oDralanexBatch;
                                break;
                            case "oDralanexDocument":
                                parameters[i] = globals.oDralanexDocument;
                                break;
                            case "oDralanexDocumentPage":
                                parameters[i] = globals.oDralanexDocumentPage;
                                break;
                            case "oDralanexDocumentViewer":
                                parameters[i] = globals.oDralanexDocumentViewer;
                                break;
                            case "oDralanexField":
                                parameters[i] = globals.oDralanexField;
                                break;
                            case "oVisualFieldObj":
                                parameters[i] = globals.oVisualFieldObj;
                                break;
                            case "bHalt":
                                // The script receives the Globals defaults (false and empty), not
                                // the caller's ref values. Results come back only through the
                                // public fields read after the call.
                                parameters[i] = globals.bHalt;
                                break;
                            case "sHaltMsg":
                                parameters[i] = globals.sHaltMsg;
                                break;
                            case "iDralanexDocumentOrder":
                                parameters[i] = globals.iDralanexDocumentOrder;
                                break;
                            case "oTextStreamIn":
                                parameters[i] = globals.oTextStreamIn;
                                break;
                            case "oTextStreamOut":
                                parameters[i] = globals.oTextStreamOut;
                                break;
                            case "oRecoTemplate":
                                parameters[i] = globals.oRecoTemplate;
                                break;
                            case "oBitmap":
                                parameters[i] = globals.oBitmap;
                                break;
                            case "oXMLDOCWebServiceResult":
                                // This parameter receives the same text as oTextStreamIn.
                                parameters[i] = globals.oTextStreamIn;
                                break;
                            case "oDralanexReleaseInstructions":
                                // Pasar directamente el tipo que espere la firma del script
                                parameters[i] = globals.oDralanexReleaseInstructions;
                                break;
                        }
                        i++;
                    }

                    // Exceptions thrown inside the script arrive wrapped in
                    // TargetInvocationException and are handled by the first catch.
                    object scriptReturn = methodInfo.Invoke(typeInstance, parameters);
                    // A void method or a null return counts as false. A non-bool return fails the
                    // cast and lands in the general catch.
                    if (scriptReturn == null) scriptReturn = false;
                    if ((bool)scriptReturn)
                    {
                        FieldInfo field;
                        // On the true path the type must expose public fields bHalt and sHaltMsg.
                        // The three halt-location fields are optional, and each must be declared
                        // exactly long or string for these casts to succeed.
                        field = type.GetField("bHalt");
                        bHalt = (bool)field.GetValue(typeInstance);
                        field = type.GetField("sHaltMsg");
                        sHaltMsg = (string)field.GetValue(typeInstance);

                        field = type.GetField("lHaltOnDoc");
                        if (field != null) lHaltOnDoc = (long)field.GetValue(typeInstance);
                        field = type.GetField("lHaltOnPage");
                        if (field != null) lHaltOnPage = (long)field.GetValue(typeInstance);
                        field = type.GetField("sHaltOnField");
                        if (field != null) sHaltOnField = (string)field.GetValue(typeInstance);

                        // A non-empty oTextStreamOut replaces element 2 of InputObject, whatever
                        // name labels that position. For example, with names oDralanexBatch,
                        // oTextStreamIn, oTextStreamOut, the third object becomes the output text.
                        // A list shorter than three elements throws, and the general catch returns
                        // false.
                        field = type.GetField("oTextStreamOut");
                        if (field != null)
                        {
                            string oStr = (string)field.GetValue(typeInstance);
                            if (oStr != "" && oStr != null) InputObject[2] = oStr;
                        }

                        return true;
                    }
                    else
                    {
                        // A false return forces bHalt to true whatever the script's field holds,
                        // and the halt-location fields are not read. sHaltMsg must exist as a
                        // public field.
                        FieldInfo field;
                        field = type.GetField("sHaltMsg");
                        sHaltMsg = (string)field.GetValue(typeInstance);
                        bHalt = true;
                        if (sHaltMsg != "") errMsg = sHaltMsg; else errMsg = "Function returned false without sHaltMsg";
                        return false;
                    }
                }

                // Reached when no public method has the requested name: nothing is invoked, yet
                // the result is success and the compiled DLL stays cached.
                return true;
            }
            catch (TargetInvocationException tiEx)
            {
                // The message combines the wrapper's text with the script's own exception text.
                errMsg = scriptFunction + " Err: " + tiEx.Message + " ErrInner: " + tiEx.InnerException!.Message;
                ThGdip.DralanexTrackLog("DRALANEX", "ckScripting.ExecuteScript", 3, 3, "Script: " + errMsg);
                iErrLineNumber = GetStackLineNumber(tiEx);
                return false;
            }
            catch (Exception ex)
            {
                // Unlike the invocation case, the stack trace text is appended to errMsg and
                // iErrLineNumber is left unchanged.
                errMsg = scriptFunction + " Err: " + ex.Message;
                if (ex.InnerException is not null) errMsg += " ErrInner: " + ex.InnerException.Message;
                if (ex.StackTrace is not null) errMsg += " ErrStack: "+ ex.StackTrace.ToString();
                ThGdip.DralanexTrackLog("DRALANEX", "ckScripting.ExecuteScript", 3, 3, "Script: " + errMsg);
                return false;
            }
        }

        /// <summary>
        /// Reads the file line of the top frame of the exception's trace. Returns 0 when there is
        /// no frame, no symbol information, or any failure while reading.
        /// </summary>
        private static int GetStackLineNumber(System.Exception ex)
        {
            try
            {
                var trace = new System.Diagnostics.StackTrace(ex, fNeedFileInfo: true);
                var frame = trace.GetFrame(0);
                if (frame is null) return 0;

                int line = frame.GetFileLineNumber();               // 0 si no hay PDB / sin símbolos

                return line;
            }
            catch (Exception e)
            {
                return 0;
            }
        }
        /// <summary>
        /// Labels each object by its exact runtime type, so a subclass of an accepted type is
        /// rejected. It then calls the named-list overload. Returns false when the script fails or
        /// sets bHalt, and true otherwise.
        /// </summary>
        public static bool ExecuteScripting(String scriptingModule,
                                            String functionName,
                                            List<object> objectList,
                                            ref bool bHalt, ref string sHaltMsg, ref long lHaltOnDoc, ref long lHaltOnPage, ref string sHaltOnField,
                                            ref string errMsg, ref int iErrLineNumber)
        {
            try
            {
                // A blank script returns true before the halt outputs are reset, so the caller's
                // ref values come back untouched.
                if (scriptingModule == null || String.IsNullOrWhiteSpace(scriptingModule)) return true; // Dralanex Always return true on null scripts if not scriptin is defined by the user

                string complMsg = "";
                int complLn = 0;
                // The halt outputs are reset here, so state from an earlier call cannot carry over
                // into this one.
                bHalt = false;
                sHaltMsg = "";
                long lngHaltOnDoc = 0;
                long lngHaltOnPage = 0;
                string strHaltOnField = "";

                List<string> inputObjectNames = new List<string>();
                List<object> inputObjects = new List<object>();

                // A null element, or a null objectList, throws on GetType; the outer catch logs it
                // and returns false.
                foreach (object o in objectList)
                {
                    if (o.GetType() == typeof(ThDocumentPage))
                    {
                        inputObjectNames.Add("oDralanexDocumentPage");
                        inputObjects.Add(o);
                    }
                    else if (o.GetType() == typeof(ThDocument))
                    {
                        inputObjectNames.Add("oDralanexDocument");
                        inputObjects.Add(o);
                    }
                    else if (o.GetType() == typeof(ThDocumentViewer))
                    {
                        inputObjectNames.Add("oDralanexDocumentViewer");
                        inputObjects.Add(o);
                    }
                    else
                    {
                        // Only sHaltMsg describes this failure; errMsg is not set.
                        sHaltMsg = "Unexpected object type recived: " + o.GetType().ToString();
                        return false;
                    }
                }
                // Halt location and error details from the inner call are copied to this method's
                // ref parameters.
                bool bOk = ExecuteScripting(scriptingModule, functionName, ref inputObjectNames, ref inputObjects, ref bHalt, ref sHaltMsg, ref lngHaltOnDoc, ref lngHaltOnPage, ref strHaltOnField, ref complMsg, ref complLn);
                // These locals start at 0, so halt-location fields the script does not set come
                // back as 0. For example, a script that returns true with lHaltOnPage = 4 yields
                // 4, and one without that field yields 0.
                lHaltOnDoc = lngHaltOnDoc;
                lHaltOnPage = lngHaltOnPage;
                sHaltOnField = strHaltOnField;
                if (!bOk)
                {
                    errMsg = complMsg;
                    iErrLineNumber = complLn;
                    // When the script left no halt message, the error text is copied into it, so
                    // callers that show only sHaltMsg still see the error.
                    if (String.IsNullOrEmpty(sHaltMsg)) sHaltMsg = complMsg;
                    return false;
                }
                // A script can return true and still halt by setting its bHalt field; callers see
                // false in that case and must read bHalt to tell it from an error.
                if (bHalt) return false;
                return true;
            }
            catch (Exception ex)
            {
                // The exception is logged and false is returned; some ref outputs may already have
                // been reset above.
                Functions.ckConfig.TrackEx(ex, 1, "", "ExecuteScripting", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckScripting.cs");
                return false;
            }
        }
        /// <summary>
        /// Source scripts go through a cheap text prefilter, so scripts that do not define the
        /// function are never compiled.
        /// </summary>
        public static bool ExecuteScripting(String scriptingModule,
                                            String functionName,
                                            ref List<string> inputObjectName,
                                            ref List<object> inputObject,
                                            ref bool bHalt, ref string sHaltMsg,
                                            ref long lHaltOnDoc, ref long lHaltOnPage, ref string sHaltOnField,
                                            ref string errMsg, ref int iErrLineNumber)
        {
            try
            {
                if (scriptingModule == null || String.IsNullOrWhiteSpace(scriptingModule)) return true;// Dralanex Always return true on null scripts if not scriptin is defined by the user
                if (!scriptingModule.StartsWith("{"))
                {
                    // The first check is a case-sensitive substring test. The second removes
                    // spaces, ignores case and requires "(" right after the name. For example,
                    // "Sub OnLoad (x)" becomes "SUBONLOAD(X)" and passes for OnLoad. A name that
                    // appears without a following "(" returns true without compiling.
                    if (scriptingModule.IndexOf(functionName) < 0) return true;
                    if (scriptingModule.Replace(" ", "").ToUpper().IndexOf(functionName.ToUpper() + "(") < 0) return true;
                }

                // JSON-header scripts skip the prefilter and always go to ExecuteScript.
                return ExecuteScript(scriptingModule, functionName, inputObjectName, inputObject, ref bHalt, ref sHaltMsg, ref lHaltOnDoc, ref lHaltOnPage, ref sHaltOnField, ref errMsg, ref iErrLineNumber);
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackEx(ex, 1, "", "ExecuteScripting", "C:\\LocalSourceCodes\\DralanexNet10\\MelnoRo\\Functions\\ckScripting.cs");
                return false;
            }
        }
    }

    /// <summary>
    /// Holds the named inputs between the mapping in ExecuteScript and the binding of parameters by
    /// name. Unset fields supply their defaults to the script.
    /// </summary>
    public class Globals
    {
        //------------------------------------------------
        // Scripting Attributes
        //------------------------------------------------
        public bool bHalt = false;
        public string sHaltMsg = "";
        public int lHaltOnDoc = 1;
        public int lHaltOnPage = 1;
        public string sHaltOnField = "";
        public object? oObdeRo;
        /// <summary>
        /// Scripts that take this parameter get 1 when the caller did not supply it.
        /// </summary>
        public int iDralanexDocumentOrder = 1;
        public object? oVisualFieldObj;
        public ThBatch? oDralanexBatch;
        public ThDocument? oDralanexDocument;
        public ThDocumentPage? oDralanexDocumentPage;
        public ThDocumentViewer? oDralanexDocumentViewer;
        public ThField? oDralanexField;
        public ThBatchReleaseInstructions? oDralanexReleaseInstructions;
        /// <summary>
        /// This field is filled by either oTextStreamIn or oXMLDOCWebServiceResult and is passed to
        /// both parameter names.
        /// </summary>
        public string oTextStreamIn = "";
        public string oTextStreamOut = "";
        public ThImgRecognitionTemplate? oRecoTemplate;
        public object? oBitmap;
    }
}
