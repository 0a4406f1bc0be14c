#!/usr/bin/env bash
# Builds the launcher and the stand-in game (stubs/), lays out a fresh scratch folder (the
# launcher's build output with stubs/games.dat as its settings, and the installation folders
# game1 and game2 with the stand-in in each), prints its path and starts the launcher from it.
set -e
cd "$(dirname "$0")"
dotnet build src/GrandTheftAutoBackup.vbproj
dotnet build stubs/StandInGame/StandInGame.vbproj
scratch=$(mktemp -d)
cp -r src/bin/Debug/net48/. "$scratch"
cp stubs/games.dat "$scratch/settings/games.dat"
for game in game1 game2; do
    mkdir "$scratch/$game"
    cp stubs/StandInGame/bin/Debug/net48/StandInGame.exe "$scratch/$game"
done
echo "Scratch folder: $scratch"
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then
    mono "$scratch/GrandTheftAutoBackup.exe"
else
    xvfb-run -a mono "$scratch/GrandTheftAutoBackup.exe"
fi
