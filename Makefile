# make test: builds the program, its stand-ins and tests, and runs the tests under Xvfb.
# make start: builds and starts the program from the run folder run/.
SHELL := /bin/bash
CONFIG ?= Debug
OUT := src/bin/$(CONFIG)/net48
TESTOUT := tests/bin/$(CONFIG)/net48
API := C:\Program Files\SDRplay\API\x86\sdrplay_api.dll
XUNIT = $(shell dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net472/xunit.console.exe

.PHONY: all build stubs run test start
all: run

stubs: build/sdrplay_api.so build/libkernel32.so
build/sdrplay_api.so: stubs/sdrplay_api/sdrplay_api.c
	mkdir -p build && gcc -O2 -shared -fPIC -Wall -o $@ $< -lm -lpthread
build/libkernel32.so: stubs/kernel32/kernel32.c
	mkdir -p build && gcc -O2 -shared -fPIC -Wall -o $@ $< -ldl

build: stubs
	dotnet build tests/SDRPlay2RSS.Tests.vbproj -c $(CONFIG) -nologo -v q

# A run folder: the program, the stand-ins where the program looks for them (the API library
# under its Windows path as a file name, kernel32 beside the program, the API's install folder
# in Mono's registry for DebugProbes) and the filter taps.
define runfolder
	cp -r $(OUT)/. $(1)/
	cp build/libkernel32.so $(1)/
	cp build/sdrplay_api.so '$(1)/$(API)'
	mkdir -p $(1)/x64 $(1)/registry/LocalMachine/software/sdrplay/service/api
	cp build/sdrplay_api.so $(1)/x64/sdrplay_api.dll
	printf '<values>\n<value name="Install_Dir" type="string">%s</value>\n</values>\n' "$$(cd $(1) && pwd)" > $(1)/registry/LocalMachine/software/sdrplay/service/api/values.xml
	cp src/LPF00025604.fcf $(1)/
endef

run: build
	mkdir -p run
	$(call runfolder,run)

test: build
	$(call runfolder,$(TESTOUT))
	n=$$((100 + RANDOM % 800)); Xvfb :$$n -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 & xvfb=$$!; \
	for i in $$(seq 100); do [ -S /tmp/.X11-unix/X$$n ] && xdpyinfo -display :$$n >/dev/null 2>&1 && break; sleep 0.1; done; \
	cd $(TESTOUT) && DISPLAY=:$$n MONO_REGISTRY_PATH=$$PWD/registry PATH=$(CURDIR)/stubs/cmd:$$PATH \
		mono $(XUNIT) SDRPlay2RSS.Tests.dll -parallel none -noshadow -noappdomain; status=$$?; kill $$xvfb; exit $$status

start: run
	cd run && MONO_REGISTRY_PATH=$$PWD/registry PATH=$(CURDIR)/stubs/cmd:$$PATH \
		SDRPLAY_STUB_TONE_HZ=$${SDRPLAY_STUB_TONE_HZ-27100000} mono SDRPlay2RSS.exe $(ARGS)
