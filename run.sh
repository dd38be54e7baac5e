#!/bin/bash
# Builds, serves and starts the secured SOAP node chain:
#   ./run.sh setup    imports the stand-in certificates of stubs/certs into Mono's stores
#   ./run.sh test     builds everything, starts the servers, runs the tests, stops the servers
#   ./run.sh start    starts sr1, sr2 and the service on port 80 of localhost (./run.sh stop stops them)
#   ./run.sh client   starts the client (under Xvfb where there is no display)
set -e
cd "$(dirname "$0")"
root=$PWD
pidfile=/tmp/securesoapnodechain-fastcgi.pid
case "$1" in
setup)
	certmgr -add -c -m -p "" My stubs/certs/router.pfx
	certmgr -add -c -m -p "" My stubs/certs/service.pfx
	certmgr -add -c AddressBook stubs/certs/service.cer
	;;
build)
	dotnet build tests/Tests.vbproj
	mkdir -p sr1/bin && cp sr2/bin/*.dll sr1/bin/
	;;
start)
	fastcgi-mono-server4 /socket=tcp:127.0.0.1:9000 /applications=/securesoapnodechain/sr1:$root/sr1,/securesoapnodechain/sr2:$root/sr2,/securesoapnodechain/service:$root/SecureSOAPNodeChain > /tmp/securesoapnodechain-fastcgi.log 2>&1 &
	echo $! > $pidfile
	nginx -c "$root/nginx.conf"
	for i in $(seq 60); do curl -sf -o /dev/null "http://localhost/securesoapnodechain/service/index.asmx?wsdl" && exit 0; sleep 1; done
	echo "the servers did not answer" >&2; exit 1
	;;
stop)
	nginx -c "$root/nginx.conf" -s stop || true
	kill "$(cat $pidfile)" 2>/dev/null || true
	;;
test)
	"$0" build
	"$0" start
	trap '"$0" stop' EXIT
	runner=$(ls ~/.nuget/packages/nunit.consolerunner/*/tools/nunit3-console.exe | tail -1)
	result=/tmp/securesoapnodechain-tests.xml
	rm -f $result
	PATH="$root/stubs:$PATH" xvfb-run -a mono "$runner" tests/bin/Tests.dll --result=$result || true
	run=$(grep -o '<test-run [^>]*' $result)
	passed=$(echo "$run" | sed 's/.* passed="\([0-9]*\)".*/\1/')
	failed=$(echo "$run" | sed 's/.* failed="\([0-9]*\)".*/\1/')
	echo "$passed passed, $failed failed"
	[ "$failed" = 0 ] && [ "$passed" -gt 0 ]
	;;
client)
	export PATH="$root/stubs:$PATH"
	if [ -n "$DISPLAY" ]; then exec mono Client/bin/Client.exe; else exec xvfb-run -a mono Client/bin/Client.exe; fi
	;;
*)
	sed -n '2,6p' "$0"; exit 2
	;;
esac
