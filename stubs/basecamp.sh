#!/bin/sh
# Stand-in for Garmin BaseCamp, a host program that is not rebuilt here. All IMG2BC asks of it is
# that BaseCamp's registry key exists; this makes that key in Mono's registry under
# $MONO_REGISTRY_PATH, where Mono keeps each key as a folder with its name lower-cased.
mkdir -p "$MONO_REGISTRY_PATH/LocalMachine/software/wow6432node/garmin/basecamp" \
         "$MONO_REGISTRY_PATH/LocalMachine/software/garmin/basecamp"
echo "BaseCamp stand-in: its key is registered in $MONO_REGISTRY_PATH"
