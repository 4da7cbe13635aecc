#!/usr/bin/env bash
# A phone on the PBX stand-in for a person's runs: baresip registered as extension EXT (password
# "secret"), auto-answering, sending TONE_WAV as its microphone and writing what it hears to
# DIR/snd. Run it through the sandbox so it shares the program's network namespace:
#   bash stubs/sandbox.sh bash stubs/pbx/phone.sh 314 5080 5555 [tone.wav]
# Then control it by sending console commands over UDP, e.g. to call the program's user 200:
#   bash stubs/sandbox.sh bash -c 'echo "/dial 200" > /dev/udp/127.0.0.1/5555'
# (/hangup, /sndcode 123#, /transfer sip:999@127.0.0.1 work the same way).
set -euo pipefail
ext=$1 port=$2 cons=$3 tone=${4:-}
dir=${SOFTPHONE_RUN:-/tmp/softphone-run}/phone-$ext
mkdir -p "$dir/snd"
if [ -z "$tone" ]; then tone="$dir/tone.wav"; sox -n -r 8000 -c 1 -b 16 "$tone" synth 600 sine 440 vol 0.3; fi
cat > "$dir/config" <<CONFIG
sip_listen 127.0.0.1:$port
net_interface 127.0.0.1
audio_player alsa,default
audio_alert alsa,default
audio_source aufile,$tone
ausrc_srate 8000
auplay_srate 8000
module_path /usr/lib/baresip/modules
module g711.so
module aufile.so
module alsa.so
module sndfile.so
module cons.so
module_tmp account.so
module_app menu.so
cons_listen 127.0.0.1:$cons
snd_path $dir/snd
CONFIG
echo "<sip:$ext@127.0.0.1>;auth_pass=secret;answermode=auto;regint=300" > "$dir/accounts"
exec baresip -f "$dir"
