# Builds the helper and the stand-ins from stubs/ into bin/, and runs the tests. All three are bundled
# by Mono's mkbundle into native executables: the processes then carry the names XXHERemote and
# XXEngine3 that the helper looks for, and the bundled helper's Process.Start runs XXHighEnd.exe
# itself (a managed XXHighEnd.exe would be run by the helper's own bundle, that is, by the helper).
BUNDLE = mkbundle --simple --deps --machine-config /etc/mono/4.5/machine.config --config /etc/mono/config

all:
	dotnet build src -c Release -o build/XXHERemote
	dotnet build stubs/XXEngine3 -c Release -o build/XXEngine3
	dotnet build stubs/XXHighEnd -c Release -o build/XXHighEnd
	mkdir -p bin
	$(BUNDLE) build/XXHERemote/XXHERemote.exe -o bin/XXHERemote
	$(BUNDLE) build/XXEngine3/XXEngine3.exe -o bin/XXEngine3
	$(BUNDLE) build/XXHighEnd/XXHighEnd.exe -o bin/XXHighEnd.exe

test: all
	xvfb-run -a dotnet test tests

.PHONY: all test
