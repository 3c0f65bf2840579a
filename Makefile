# Builds the program, the stand-ins in stubs/ and the tests; runs the tests or the program under Mono and Xvfb.
CONFIG = Release
OUT = src/bin/$(CONFIG)/net48
MEDIA = $(OUT)
RUNNER = $(shell dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
# -noreset: Xvfb otherwise resets when its last client leaves, and drops a connection that a program opens then.
XVFB = xvfb-run -a -s "-screen 0 1280x1024x24 -noreset"

build:
	gcc -shared -fPIC -O2 -Wall -o stubs/win32/libwin32stub.so stubs/win32/win32stub.c
	dotnet build -c $(CONFIG) -nologo -v q tests/XamUpdate.Tests.vbproj

test: build
	MONO_IOMAP=all $(XVFB) mono $(RUNNER) tests/bin/$(CONFIG)/net48/XamUpdate.Tests.dll -parallel none -noshadow

start: build
	[ "$$(realpath $(MEDIA))" = "$$(realpath $(OUT))" ] || cp -r $(OUT)/. $(MEDIA)/
	MONO_IOMAP=all $(XVFB) mono $(MEDIA)/XamUpdate.exe

.PHONY: build test start
