#!/bin/bash
# Starts the patcher under Xvfb (with a window manager, so the form is activated) against an
# install made for the run: the install's folders under out/patcher-run/K3000, registered in Mono's
# registry, and a patch folder holding the patcher and the files it brings. The first argument
# --no-install runs it with no install registered; the others go to the patcher. A message box
# the patcher shows (titled "patcher") is saved as out/patcher-run/message-box.png and answered OK.
set -e
cd "$(dirname "$0")/.."
run=$PWD/out/patcher-run
install=$run/K3000/Program
patch=$run/patch
key='HKEY_LOCAL_MACHINE\SOFTWARE\DALNELIO\Welnemex 3000\Installed'
rm -rf "$run"
mkdir -p "$install/General" "$install/Common" "$install/Apps" "$install/Asms" "$run/K3000/Diags"
cp -r 002_patcher/src/bin/Debug/net48 "$patch"
mkdir -p "$patch/NewUIToolbars" "$patch/BibliographyFormats" "$patch/ReadTheWeb" "$patch/English"
echo "Licence terms" > "$patch/License.txt"
echo "1=Welcome to Welnemex 3000" > "$patch/English/K3000Msg.txt"
echo "[Toolbar]" > "$patch/NewUIToolbars/Reading.tbr"
echo "<format name=\"APA\"/>" > "$patch/BibliographyFormats/APA.xml"
cp 010_K3LocalReadTheWebHost/src/bin/Debug/net48/* "$patch/ReadTheWeb/"
cp 012_WordPredictionMapPatcher/src/bin/Debug/net48/WordPredictionMapPatcher.exe "$patch/"
cp "stubs/Welnemex3000/bin/Debug/net48/Welnemex 3000.exe" "$patch/"
cp "stubs/Welnemex3000/bin/Debug/net48/Welnemex 3000.exe" "$install/"
if [ "$1" = --no-install ]; then
  shift
  csharp -e "Microsoft.Win32.Registry.SetValue(@\"$key\", \"ProgramPath\", \"\");"
else
  csharp -e "Microsoft.Win32.Registry.SetValue(@\"$key\", \"ProgramPath\", \"$install\");"
fi
cd "$patch"
export run
xvfb-run -a sh -c 'openbox >/dev/null 2>&1 & sleep 1; MONO_IOMAP=all mono patcher.exe "$@" & patcher=$!
  while kill -0 $patcher 2>/dev/null; do
    box=$(xdotool search --onlyvisible --name "^patcher\$" 2>/dev/null | head -n 1)
    if [ -n "$box" ]; then
      sleep 1; scrot -o "$run/message-box.png"; echo "The patcher showed a message box: $run/message-box.png"
      xdotool windowactivate --sync $box key Return
    fi
    sleep 0.5
  done' patcher "${@:--k3}"
for f in "$install/DALNELIO Patch Log.txt" "$install/DALNELIOPatchUpdate.dat" "$install/Welnemex 3000.log"; do
  [ -f "$f" ] && { echo "== $f"; cat "$f"; }
done
exit 0
