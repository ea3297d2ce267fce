#!/usr/bin/env bash
# Builds the program, its stand-ins and its tests with the .NET SDK, and the native stand-in for the
# Windows DLLs with gcc into the program's and the tests' output folders.
set -e
cd "$(dirname "$0")"
for project in tests/SIExternal.Tests.vbproj stubs/AddIn/AddIn.vbproj; do
  dotnet build -nologo -v quiet -clp:ErrorsOnly "$project"
done
for folder in src/bin/Debug/net48 tests/bin/Debug/net48; do
  for dll in kernel32 user32 shell32; do
    gcc -shared -fPIC -O2 -o "$folder/lib$dll.so" stubs/native/win32.c
  done
done
