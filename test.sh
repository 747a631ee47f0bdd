#!/usr/bin/env bash
# Builds everything and starts the sites with start.sh, runs the tests of both parts, then stops
# what start.sh started.
set -e
cd "$(dirname "$0")"
./start.sh &
server=$!
trap 'kill $server 2>/dev/null; wait $server' EXIT
# The first request of each site compiles its markup: wait for both to answer.
for url in http://127.0.0.1:8080/WebForm1.aspx http://127.0.0.1:8081/; do
	curl -sf -o /dev/null -m 300 --retry 120 --retry-delay 1 --retry-connrefused "$url"
done
status=0
dotnet test 001_WebMeteo/tests || status=1
dotnet test 002_Meteo/tests || status=1
exit $status
