# Builds both parts and the native stand-ins in stubs/; see README.md.
XUNIT := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
XVFB ?= xvfb-run -a
MONO := MONO_IOMAP=all LD_LIBRARY_PATH=$(CURDIR)/stubs/bin $(XVFB) mono
TESTS := 001_Library/tests/bin/Debug/net48/Library.Tests.dll \
	002_DLLInstall/tests/bin/Debug/net48/DLLInstall.Tests.dll
EXAMPLE := 001_Library/example/bin/Debug/net48/Example.exe

# The scratch working folder of the installer's host.
WORK ?= /tmp/uFOTO-driver
# Lays the driver package's stand-ins in folder $(1), where Mono's Shell finds the code's fixed
# paths "C:\VS_dirver\...".
LAY = mkdir -p "$(1)/C:/VS_dirver" && for f in install_SubDSP.bat drvuninstall.exe; do \
	cp stubs/$$f "$(1)/C:/VS_dirver/" && cp stubs/$$f "$(1)/C:\VS_dirver\\$$f"; done

.PHONY: build stubs test example install uninstall
build: stubs
	dotnet build 001_Library/tests
	dotnet build 001_Library/example
	dotnet build 002_DLLInstall/tests

stubs:
	mkdir -p stubs/bin
	gcc -shared -fPIC -Wall -o stubs/bin/libkernel32.so stubs/kernel32.c
	gcc -shared -fPIC -Wall -o stubs/bin/libsetupapi.so stubs/setupapi.c

# HOME is a scratch folder, with the driver package's stand-ins.
test: build
	scratch=$$(mktemp -d) && $(call LAY,$$scratch) && HOME=$$scratch $(MONO) $(XUNIT) $(TESTS) -parallel none

$(EXAMPLE): $(wildcard 001_Library/*/*.cs 001_Library/src/*/*.cs)
	dotnet build 001_Library/example

example: stubs $(EXAMPLE)
	$(MONO) $(EXAMPLE) $(DRIVE)

install uninstall: build
	$(call LAY,$(WORK))
	cp 002_DLLInstall/src/bin/Debug/net48/DLLInstall.dll "$(WORK)"
	cd "$(WORK)" && $(MONO) /usr/lib/mono/4.5/installutil.exe $(if $(filter uninstall,$@),/u) DLLInstall.dll
