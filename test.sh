#!/bin/bash
# Builds everything and runs all tests: starts the MariaDB stand-in, then runs the xunit tests
# under Mono (MONO_IOMAP for backslash paths, a registry of the run's own) and Xvfb.
set -e
cd "$(dirname "$0")"
bash stubs/mariadb.sh
export MONO_IOMAP=all MONO_REGISTRY_PATH=/tmp/calrevel-registry-${CALREVEL_DB:-calrevel}
xvfb-run -a dotnet test tests "$@"
