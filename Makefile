# make build: the Win32 stand-in and every project; make test: build, then run every test under Mono.
# Mono needs a display (Xvfb :99, DISPLAY=:99); the Win32 stand-in is reached through MONO_CONFIG.
SHELL := /bin/bash
.SHELLFLAGS := -o pipefail -ec
export MONO_IOMAP := all
export MONO_CONFIG := $(CURDIR)/stubs/Win32/bin/mono.config
XUNIT := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
TESTS := tests/VbTests/bin/Debug/net48/VbTests.dll tests/AddinTests/bin/Debug/net48/AddinTests.dll

build:
	$(MAKE) -C stubs/Win32
	dotnet build NumberInCircle.sln

test: build
	mkdir -p bin
	timeout 1500 mono $(XUNIT) $(TESTS) -noshadow -parallel none | tee bin/xunit.log
	awk '/Total:/ {gsub(",", ""); t += $$3; e += $$5; f += $$7; s += $$9} END {print t - e - f - s " passed, " e + f " failed, " s " skipped"}' bin/xunit.log

.PHONY: build test
