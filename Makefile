# Builds the library, its example and its tests, and runs them on Mono under a virtual X display
# (the library's notification window is a Windows Forms form).
PACKAGES := $(shell dotnet nuget locals global-packages --list | sed 's/^global-packages: //')

test:
	dotnet build example
	dotnet build tests
	xvfb-run -a mono $(PACKAGES)xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/CALTERIXPMBus.Tests.dll -noappdomain

example:
	dotnet build example
	xvfb-run -a mono example/bin/Debug/net48/Example.exe

.PHONY: test example
