# `make test` builds the program, the stand-ins in stubs/ and the tests, and runs the tests under
# Xvfb; `make run [FOLDER=...]` starts the program.
export MONO_IOMAP = all
export PATH := $(CURDIR)/stubs:$(PATH)
export LD_LIBRARY_PATH := $(CURDIR)/stubs/bin
XUNIT = $(or $(NUGET_PACKAGES),$(HOME)/.nuget/packages)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build:
	mkdir -p stubs/bin
	gcc -shared -fPIC -o stubs/bin/libuser32.so stubs/user32.c
	gcc -shared -fPIC -o stubs/bin/libversion.so stubs/version.c
	dotnet build tests

test: build
	# -noreset: a server that resets when its last client leaves drops the next one to connect.
	xvfb-run -a -s "-screen 0 1024x768x24 -noreset" mono $(XUNIT) tests/bin/Debug/net48/BravoMex.Tests.dll -noappdomain -parallel none

run: build
	mono src/bin/Debug/net48/BravoMex.exe $(FOLDER)
