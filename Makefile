# Builds the kit and the stand-in in stubs/, runs all tests, starts the utility or the VB sample.
# The programs run under Mono with the stand-in in place of the Windows HID stack: their drawers
# are the files in ./drawers, and their configuration file is written in this folder.

NUGET_PACKAGES ?= $(HOME)/.nuget/packages
XUNIT = $(NUGET_PACKAGES)/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
OUT = bin/Debug/net48
TESTS = EvtaLor/tests/$(OUT)/EvtaLor.Tests.dll \
	USBMDDNETSUSNSample/tests/$(OUT)/USBMDDNETSUSNSample.Tests.dll \
	USBMDDNETSUSNUTIL/tests/$(OUT)/USBMDDNETSUSNUTIL.Tests.dll
STUB = LD_LIBRARY_PATH=$(CURDIR)/stubs HIDSTUB_DRAWERS=$(CURDIR)/drawers

.PHONY: build test utility sample

build:
	gcc -Wall -shared -fPIC -O2 -o stubs/libhidstub.so stubs/hidstub.c
	dotnet build USBMDDNETSUSN.slnx

test: build
	LD_LIBRARY_PATH=$(CURDIR)/stubs xvfb-run -a mono $(XUNIT) $(TESTS) -noshadow -parallel none

utility: build
	mkdir -p drawers
	$(STUB) mono USBMDDNETSUSNUTIL/src/$(OUT)/USBMDDNETSUSNUTIL.exe

sample: build
	mkdir -p drawers
	$(STUB) mono USBMDDNETSUSNSample/src/$(OUT)/USBMDDNETSUSNSample.exe
