# make test: builds the reader's stand-in, both parts and the tests, then runs the tests.
# make run:  builds, then starts the program on the stand-in's sample hopper.
export LD_LIBRARY_PATH := $(CURDIR)/stubs/bin
export MONO_IOMAP := all

build:
	mkdir -p stubs/bin
	gcc -shared -fPIC -O2 -o stubs/bin/libSkDvSr3500Img.so stubs/SkDvSr3500Img.c -lpthread
	ln -sf libSkDvSr3500Img.so stubs/bin/libOMRAPI.so
	dotnet build SkDvSample.slnx

test: build
	xvfb-run -a dotnet test tests/SkDvSample.Tests.vbproj --no-build

run: build
	SKDV_HOPPER=$${SKDV_HOPPER:-$(CURDIR)/stubs/hopper} mono 001_SkDvSample/src/bin/Debug/net48/SkDvSample.exe

.PHONY: build test run
