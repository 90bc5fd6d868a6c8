#!/usr/bin/env bash
# Builds every part and runs all tests under Mono, with a registry of their own.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build Backend.slnx -nologo -v:q
export MONO_IOMAP=all MONO_REGISTRY_PATH=$(mktemp -d) SERVERS=$(mktemp -d) SMTP_PORT=2526 POP3_PORT=1111 IMAP_PORT=1144 GRAPH_PORT=8089
# The mail servers on 127.0.0.1: one mailbox user a test.
./servers.sh "$SERVERS" pop3=pop3 imap=imap batchlist=batchlist replies=replies graph=graph graphbody=graphbody
trap './servers.sh "$SERVERS" stop' EXIT
set +e
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll | tee /tmp/xunit.out
status=${PIPESTATUS[0]}
set -e
awk '/Tests  Total:/ {gsub(",",""); print $3-$7-$5-$9 " passed, " $7+$5 " failed, " $9 " skipped"}' /tmp/xunit.out
exit $status
