#!/bin/sh
# Stand-in for the help viewer (a host program; Mono's Help.ShowHelp starts $MONO_HELP_VIEWER with
# the help file and topic): records each request as one line, the arguments separated by tabs,
# in $HELP_VIEWER_LOG (default ~/help-viewer.log).
log=${HELP_VIEWER_LOG:-$HOME/help-viewer.log}
line=$(date '+%Y-%m-%dT%H:%M:%S')
for a in "$@"; do line="$line	$a"; done
printf '%s\n' "$line" >> "$log"
