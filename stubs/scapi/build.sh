#!/bin/bash
# Builds the card-reader stand-in (scapi.c) twice, once for each vendor library name that Mono looks up:
# scapi_ope.dll -> libscapi_ope.so, scapi_adm.dll -> libscapi_adm.so. Needs gcc and libssl-dev.
set -euo pipefail
cd "$(dirname "$0")/../.."
mkdir -p stubs/scapi/lib
gcc -shared -fPIC -O2 -Wall -o stubs/scapi/lib/libscapi_ope.so stubs/scapi/scapi.c -lcrypto
gcc -shared -fPIC -O2 -Wall -o stubs/scapi/lib/libscapi_adm.so stubs/scapi/scapi.c -lcrypto
