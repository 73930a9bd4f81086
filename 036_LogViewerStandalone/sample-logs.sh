#!/bin/sh
# Makes a small log folder in the layout LogViewerDll.LogManager_Server reads (TEXT/<date>/<user>.txt,
# fields separated by Chr(1); Images/ for the capture screenshots) and prints its path.
# Usage: mono LogViewerStandalone.exe "english|$(sh sample-logs.sh)"
d=$(mktemp -d)
t=$(date +%F)
y=$(date -d yesterday +%F 2>/dev/null || date -v-1d +%F)
mkdir -p "$d/TEXT/$t" "$d/TEXT/$y" "$d/Images"
s=$(printf '\001')
line() { printf '%s\n' "$*" | sed "s/|/$s/g"; }
{
  line "08:00:05|0|PC01|$t 08:00:00|Notepad - notes.txt|0x1A|OPEN"
  line "08:10:05|0|PC01|$t 08:00:00|Notepad - notes.txt|0x1A|CLOSED"
  line "08:01:00|1|PC01|$t 08:00:00|C:/Windows/notepad.exe|4242|OPEN"
  line "08:02:00|2|PC01|$t 08:00:00|www.example.com|93.184.216.34"
  line "08:02:30|2|PC01|$t 08:00:00|www.example.org|93.184.216.35"
  line "08:03:00|3|PC01|$t 08:00:00|report.docx|Office Printer|Mono|1|3"
  line "08:04:00|4|PC01|$t 08:00:00|C:/Users/alice/old.txt"
  line "08:05:00|5|PC01|$t 08:00:00|0|games website|shot1.png||||0|first capture|High"
} > "$d/TEXT/$t/alice.txt"
{
  line "09:15:00|2|PC02|$t 09:00:00|www.example.com|93.184.216.34"
  line "09:20:00|5|PC02|$t 09:00:00|3|chat window|shot1.png||||1|checked|Low"
} > "$d/TEXT/$t/bob.txt"
line "10:00:00|2|PC01|$y 10:00:00|www.example.com|93.184.216.34" > "$d/TEXT/$y/alice.txt"
printf '%s' 'iVBORw0KGgoAAAANSUhEUgAAAEAAAAAoCAIAAADBrGu+AAAAUklEQVR42u3XMQ0AMAgEQKTgX02lVEINlImFpkcYGbjp87GLWZnXnXYfAAAAAAAtwCuPVvcAAAAAAD2AJAYAAADQByQxAAAAgD4giQEAAAC+BBwuq2EevLitTQAAAABJRU5ErkJggg==' | base64 -d > "$d/Images/shot1.png"
echo "$d"
