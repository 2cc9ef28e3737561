# make test: builds the program, its tests and the winscard.dll stand-in, and runs the tests.
# make run: starts the program on the stand-in's reader (WINSCARD_CARD names the card's file).
export LD_LIBRARY_PATH := $(CURDIR)/stubs/winscard
XUNIT := $(or $(NUGET_PACKAGES),$(HOME)/.nuget/packages)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

stubs/winscard/libwinscard.so: stubs/winscard/winscard.c
	gcc -shared -fPIC -o $@ $<

test: stubs/winscard/libwinscard.so
	dotnet build tests
	xvfb-run -a mono $(XUNIT) tests/bin/Debug/net48/NFCPCSC.Tests.dll

run: stubs/winscard/libwinscard.so
	dotnet build src
	mono src/bin/Debug/net48/NFCPCSC.exe

.PHONY: test run
