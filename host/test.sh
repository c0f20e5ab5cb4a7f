#!/usr/bin/env bash
# Builds everything and runs every test: the library's (VB, inside requests that the tests
# build), then the pages' (C#, over HTTP against the site, which this starts and stops).
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
bash host/seed-registry.sh
# With a display, as the library's Delete and Rename retries call Windows Forms.
xvfb-run -a dotnet test 001_ActiveFile/tests -nologo
trap 'bash host/stop.sh' EXIT
bash host/start.sh
dotnet test 002_VB/tests -nologo
