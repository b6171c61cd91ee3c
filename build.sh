#!/usr/bin/env bash
# The one command that builds every part, in order (README.md). Outputs: out/bin (net48 programs and libraries,
# run with mono), out/PrilaBex (net10.0 web API), out/tests (test assemblies).
# Usage: bash build.sh [step ...]   (no step: every step of ALL, in order)
set -euo pipefail
cd "$(dirname "$0")"
B="dotnet build -c Release -nologo -v:q -clp:ErrorsOnly"
step() {
  case "$1" in
    stubs)     $B stubs/Stubs.csproj; $B stubs/DralanexDynaScan/DralanexDynaScan.csproj; $B stubs/SoftekBarcodeNet.csproj; $B stubs/ElvenixServer/ElvenixServer.csproj; $B stubs/CloudStandIn/CloudStandIn.csproj
               gcc -shared -fPIC -O2 -o out/bin/libtwaindsm.so stubs/twaindsm/twaindsm.c && cp out/bin/libtwaindsm.so out/bin/libtwain_32.so ;;  # stand-in TWAIN DSM
    # The DraviVo <-> Functions cycle (../shared/BUILD.md), four steps:
    skeleton)  python3 build/gen_skeleton.py 006_DraviVo/src out/skeleton-src/DraviVo.Skeleton.vb   # 1. types-only skeleton
               $B build/Skeleton/DraviVo.Skeleton.vbproj ;;
    fref)      $B 007_Functions/src/Functions.csproj -p:BootstrapStage=ref ;;                     # 2. Functions reference assembly
    dravivo)   $B 006_DraviVo/src/DraviVo.vbproj ;;                                               # 3. DraviVo in full
    functions) $B 007_Functions/src/Functions.csproj ;;                                           # 4. Functions in full
    zalratec)  $B 008_ZalraTec/src/ZalraTec.vbproj ;;
    scanworker) $B 004_ScanWorker/src/ScanWorker.csproj ;;
    obdero)    $B 005_ObdeRo/src/ObdeRo.vbproj
               # the OCR engine folder the program looks for beside it (ThOCRLib.TesseractGetNewstEngine): Debian's tesseract
               if [ -x /usr/bin/tesseract ]; then t=out/bin/tesseract-ocr-5.50; mkdir -p $t
                 printf '#!/bin/sh\nexec /usr/bin/tesseract "$@"\n' > $t/tesseract.exe; chmod +x $t/tesseract.exe
                 ln -sfn "$(ls -d /usr/share/tesseract-ocr/*/tessdata | head -n1)" $t/tessdata; fi
               # the PDFBox jar the program looks for beside it (DllLibPDFBox.PdfBoxPath): a manifest-only jar that starts Debian's PDFBox 2 tools
               if [ -f /usr/share/java/pdfbox2-tools.jar ]; then python3 -c "import zipfile; zipfile.ZipFile('out/bin/pdfbox-app-Latest.jar', 'w').writestr('META-INF/MANIFEST.MF', 'Manifest-Version: 1.0\nMain-Class: org.apache.pdfbox.tools.PDFBox\nClass-Path: file:/usr/share/java/pdfbox2-tools.jar file:/usr/share/java/pdfbox2.jar file:/usr/share/java/fontbox2.jar file:/usr/share/java/commons-logging.jar\n\n')"; fi ;;
    templates) $B 001_ckScriptingVBCaptikaScripting/src/ckScriptingVBCaptikaScripting.vbproj
               $B 002_CaptikaScripting/src/CaptikaScripting.csproj ;;
    prilabex)  $B 003_PrilaBex/src/PrilaBex.csproj
               # the PDFBox jar beside it as well (DllLibPDFBox.PdfBoxPath): the one the obdero step made
               if [ -f out/bin/pdfbox-app-Latest.jar ]; then cp out/bin/pdfbox-app-Latest.jar out/PrilaBex/; fi ;;
    tests)     for t in $TESTS; do $B tests/$t/$t.*proj; done ;;                                    # TESTS below
    *) echo "unknown step $1"; exit 2 ;;
  esac
}
# Parts in the build so far (README.md, "Pending" names what is not in yet).
ALL="stubs skeleton fref dravivo functions zalratec templates obdero scanworker prilabex tests"
# Test projects in the build (tests/<name>/): net48 ones run by .ci/run with the xunit console on mono, *PrilaBex* with dotnet test.
export TESTS="ZalraTec.Tests Functions.Tests Scripting.Tests DraviVo.Tests ScanWorker.Tests PrilaBex.Tests Recognition.Tests Login.Tests Cloud.Tests ScanEngines.Tests Forms.Tests Desktop.Tests Destinations.Tests Elvenix.Tests Robot.Tests PrilaBex.Robot.Tests"
for s in ${@:-$ALL}; do
  # one build at a time on this machine (several shells may build at once)
  flock /tmp/dralanex-build.lock bash -c "set -euo pipefail; $(declare -f step); B='$B'; step $s"
done
