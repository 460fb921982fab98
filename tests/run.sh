#!/usr/bin/env bash
# Builds everything, starts the services the tests need, runs all tests and stops the services
# again (README's test command).
set -e
cd "$(dirname "$0")/.."
dotnet build

wait_port() {
    for i in $(seq 120); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.5; done
    echo "nothing listens on port $1" >&2; return 1
}

mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 & SQL_PID=$!
export MAILBOX=$(mktemp -d)
mkdir -p "$MAILBOX/tmp" "$MAILBOX/new" "$MAILBOX/cur"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$MAILBOX" & SMTP_PID=$!
rabbitmq-server -detached
trap 'kill $SQL_PID $SMTP_PID; rabbitmqctl stop >/dev/null' EXIT
wait_port 14330
wait_port 2525
wait_port 5672

MONO_IOMAP=all dotnet test --no-build
