#!/bin/bash
# bash run.sh test: builds InicioSistema, its stand-ins (stubs/) and tests into out/, runs the tests.
# bash run.sh start: builds, lays out /SPW (C:\SPW here) when missing, starts the portal stand-in
# on port 8087 with the releases in releases/ (one folder a version, files named by their id),
# and runs InicioSistema.exe under Mono with the C: drive and Kernel32 stand-in preloaded.
set -e
cd "$(dirname "$0")"
dotnet build tests -o out -nologo -v q
gcc -shared -fPIC -Wl,-soname,libKernel32.so -o out/libKernel32.so stubs/kernel32.c -ldl
export LD_PRELOAD=$PWD/out/libKernel32.so
[ -n "$DISPLAY" ] || X="xvfb-run -a"
if [ "$1" = test ]; then
    exec $X dotnet test out/InicioSistema.Tests.dll
fi
if [ ! -d /SPW ]; then
    mkdir -p /SPW/Arquivos/Cadastros /SPW/Executaveis_Old
    printf '[001]\n4=http://127.0.0.1:8087/ErpWs\n6=1\n[003]\n4=12345\n' > /SPW/Arquivos/SPW.INI
    echo '<EMPRESA><ID_EMPRESA>1</ID_EMPRESA></EMPRESA>' > /SPW/Arquivos/Cadastros/Empresa.xml
    cp out/SPW.exe /SPW/
fi
mkdir -p releases
mono out/Portal.exe 8087 releases & trap "kill $!" EXIT
$X mono out/InicioSistema.exe
