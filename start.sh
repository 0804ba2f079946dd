#!/usr/bin/env bash
# Starts JustScrobble on Linux with the host stand-ins it needs: Xvfb where no display is set,
# trayer as the notification area, the Windows Run key in Mono's registry, and the Last.fm
# stand-in (stubs/LastFmService) that LASTFM_API_URL points the scrobbler library at.
set -e
cd "$(dirname "$0")"
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1024x768x24" "$0" "$@"
fi
dotnet build src/JustScrobble.vbproj -v q -nologo
dotnet build stubs/LastFmService -v q -nologo
mkdir -p ~/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run

URL=http://127.0.0.1:${LASTFM_PORT:-18080}/2.0/
STANDIN="mono stubs/LastFmService/bin/Debug/net48/LastFmService.exe $URL ${LASTFM_DATA:-$HOME/.lastfm-stand-in} ${LASTFM_USERS:-user:secret}"
$STANDIN &
STANDIN_PID=$!
trayer --edge top --align right --widthtype request --height 24 &
TRAYER_PID=$!
trap 'kill $STANDIN_PID $TRAYER_PID 2>/dev/null || true' EXIT
echo "Last.fm stand-in: pid $STANDIN_PID; to start it again: $STANDIN"

set +e
LASTFM_API_URL=$URL mono src/bin/Debug/net48/JustScrobble.exe
exit $?
