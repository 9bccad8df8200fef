#!/usr/bin/env bash
# Sets up as test.sh does, then serves the booking screen until stopped (Ctrl+C).
source "$(dirname "$0")/host.sh"
setup
serve
echo "Sign in with any user and hospital code, then the screen for a free slot of the sample machine opens:"
echo "$URL/Dialysis/NewAppointment.aspx?Date=15/01/2027&Time=08:30-30&Equipment=DM01&Ecode=DM01&AE=A"
wait
