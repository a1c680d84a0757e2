#!/usr/bin/env bash
# HotDocument's commands (README.md):
#   ./run.sh test                  build everything, then run all tests
#   ./run.sh install VB8 [CS8]     lay out the install folder and run the installer's custom action
#   ./run.sh start SLN COMMAND     run the add-in's command in the IDE stand-in on a solution
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
out=$here/out
run=$out/run
cmd=${1:-test}
shift || true

# Under Xvfb when there is no display (the add-in's forms need one).
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$cmd" "$@"
fi
export LD_LIBRARY_PATH="$out/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_IOMAP=all

build() {
  mkdir -p "$out/lib"
  cc -shared -fPIC -O2 -o "$out/lib/libkernel32.so" "$here/stubs/Win32/win32.c"
  cp "$out/lib/libkernel32.so" "$out/lib/libuser32.so"
  dotnet build "$here/HotDocument.sln" -v q -nologo
}

# The run's Windows folder, app data folder, home (My Documents, Mono's registry) and temp folder.
runenv() {
  mkdir -p "$run/windir" "$run/appdata" "$run/home" "$run/tmp"
  export windir=$run/windir APPDATA=$run/appdata HOME=$run/home TMPDIR=$run/tmp
}

case $cmd in
  test)
    export MONO_REGISTRY_PATH=$out/test-registry
    build
    dotnet test "$here/HotDocument.sln" --no-build -v q -nologo
    ;;
  install)
    runenv
    ins=$run/HotDocument
    mkdir -p "$ins/Etc" "$ins/Menu" "$run/bin"
    cp "$here"/HotDocument/src/bin/Debug/net48/*.dll "$ins/"
    cp "$here/HotDocument/src/Etc/HotDocument.AddIn" "$ins/Etc/"
    cp "$here/stubs/Tools/SetAddinMenu/bin/Debug/net48/SetAddinMenu.exe" "$ins/Menu/"
    cp "$here/stubs/Tools/cacls/bin/Debug/net48/cacls.exe" "$run/bin/"
    for lang in "$@"; do
      # As the setup program does: the shipped Visual Basic (53) or C# (54) ini set under the edition's number.
      case $lang in
        VB) n=48 s=53 ;; CS) n=49 s=54 ;; VB8) n=53 s=53 ;; CS8) n=54 s=54 ;;
        VB9) n=59 s=53 ;; CS9) n=60 s=54 ;; VB10) n=64 s=53 ;; CS10) n=65 s=54 ;;
      esac
      for kind in V J M X; do
        cp "$here/HotDocument/src/Ini/HotDoc$kind$s.Ini" "$windir/HotDoc$kind$n.Ini"
      done
      PATH=$run/bin:$PATH mono "$here/stubs/Tools/InstallUtil/bin/Debug/net48/InstallUtil.exe" \
        "/Args=$ins/" "/Lang=$lang" "$here/InsAddFunc/src/bin/Debug/net48/InsAddFunc.dll"
    done
    ;;
  start)
    runenv
    sln=$1 command=$2
    shift 2
    # The generator stand-in watches the settings file of the command's edition (HOTDOC53: HotDocV53.Ini).
    mono "$here/stubs/HotDoc/bin/Debug/net48/HotDoc.exe" "$APPDATA/HotDocument/Ini02/HotDocV${command##*HOTDOC}.Ini" &
    generator=$!
    sleep 1
    code=0
    mono "$here/stubs/VisualStudio/bin/Debug/net48/devenv.exe" "$run/HotDocument/Etc/HotDocument.AddIn" "$sln" "$command" "$@" || code=$?
    sleep 2
    kill $generator 2>/dev/null || true
    exit $code
    ;;
  *)
    echo "usage: $0 test | install EDITION... | start SLN COMMAND" >&2
    exit 2
    ;;
esac
