# Builds both parts and the native stand-ins in stubs/; see README.md.
XUNIT := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
MONO := MONO_IOMAP=all LD_LIBRARY_PATH=$(CURDIR)/stubs/bin xvfb-run -a mono
LIBRARY := 001_Library/tests/bin/Debug/net48
EXAMPLE := 001_Library/example/bin/Debug/net48/Example.exe

.PHONY: build stubs test example
build: stubs
	dotnet build 001_Library/tests
	dotnet build 001_Library/example
	dotnet build 002_DLLInstall/src

stubs:
	mkdir -p stubs/bin
	gcc -shared -fPIC -Wall -o stubs/bin/libkernel32.so stubs/kernel32.c
	gcc -shared -fPIC -Wall -o stubs/bin/libsetupapi.so stubs/setupapi.c

test: build
	HOME=$$(mktemp -d) $(MONO) $(XUNIT) $(LIBRARY)/Library.Tests.dll -parallel none

$(EXAMPLE): $(wildcard 001_Library/*/*.cs 001_Library/src/*/*.cs)
	dotnet build 001_Library/example
	dotnet build 002_DLLInstall/src

example: stubs $(EXAMPLE)
	$(MONO) $(EXAMPLE) $(DRIVE)
