# make test: builds everything (the card stand-in included) and runs all tests.
# make run:  starts the agent with the stand-ins it needs from stubs/ (see README.md).

XUNIT := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe
NET48 := bin/Debug/net48
export LD_LIBRARY_PATH := $(CURDIR)/stubs/scapi/lib
export LANG := th_TH.TIS-620

.PHONY: build test run

build:
	bash stubs/scapi/build.sh
	dotnet build Security.sln

test: build
	xvfb-run -a mono $(XUNIT) 002_TORTEZARNDSmartCardCore/tests/$(NET48)/TORTEZARNDSmartCardCore.Tests.dll \
		001_AgentService/tests/$(NET48)/AgentService.Tests.dll

run: build
	rm -rf /tmp/agent-card && cp -r stubs/scapi/card /tmp/agent-card
	mono stubs/licence-server/$(NET48)/LicenceServer.exe 8090 1.0.0 2026-12-15T00:00:00Z LICENCE-SERVER-01 SECURITY 100 100 & licence=$$!; \
	mono stubs/ami-server/$(NET48)/AmiServer.exe 8091 & ami=$$!; \
	SCAPI_CARD_DIR=/tmp/agent-card $(if $(DISPLAY),,xvfb-run -a) mono 001_AgentService/src/$(NET48)/AgentService.exe $(ARGS); \
	kill $$licence $$ami
