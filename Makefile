# make: builds delfile.exe and the native stand-ins in stubs/; make test: runs the tests under
# Xvfb; make run: starts delfile.exe under Mono.
BIN := $(CURDIR)/src/bin/Release/net48
STUBS := stubs/libkernel32.so stubs/libshfolder.so

# Mono loads the stand-ins from stubs/ and, with MONO_IOMAP, reads the paths that the code joins
# with "\".
export LD_LIBRARY_PATH := $(CURDIR)/stubs
export MONO_IOMAP := all
export DELFILE_BIN := $(BIN)

all: $(STUBS)
	dotnet build src -c Release

stubs/lib%.so: stubs/%.c
	cc -shared -fPIC -O2 -Wall -o $@ $<

# -noreset: Xvfb refuses clients while it resets after its last one leaves.
test: all
	xvfb-run -a -s -noreset dotnet test tests

run: all
	mono $(BIN)/delfile.exe

.PHONY: all test run
