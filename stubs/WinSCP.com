#!/usr/bin/env bash
# Stand-in for WinSCP.com, WinSCP's console client (a Windows program), so FtpSyncAgent runs here.
# It takes the arguments RunWinScpAsync passes (/ini=nul /script="FILE" /log="FILE"), turns the
# script's commands into lftp commands and hands them to lftp (Debian's package):
#   open ftp://USER:PASSWORD@HOST:PORT [switches]   (%-encoding allowed; switches are ignored: no TLS)
#   ls, pwd                                          (both contact the server)
#   synchronize local "LOCAL" "REMOTE"               (new and changed files of REMOTE into LOCAL, deletes nothing)
#   option ..., exit
# %NAME% in a line is replaced by the environment variable NAME (the agent passes FTP_PASSWORD so).
# Output goes to stdout and, with /log=FILE, into FILE too; exit 0 on success, 1 on any failure.
set -u
script="" log=""
for arg in "$@"; do
    case "$arg" in
        /script=*) script="${arg#/script=}" ;;
        /log=*) log="${arg#/log=}" ;;
    esac
done
if [[ -n $log ]]; then exec > >(tee -a "$log") 2>&1; else exec 2>&1; fi
[[ -f $script ]] || { echo "Script file not found: $script"; exit 1; }

# Splits a line into words: "..." groups, and "" inside quotes is one quote, as QuoteWinScp writes.
split_words() {
    local s="$1" w="" quoted=0 started=0 i c
    words=()
    for ((i = 0; i < ${#s}; i++)); do
        c="${s:i:1}"
        if ((quoted)); then
            if [[ $c != '"' ]]; then w+="$c"
            elif [[ ${s:i+1:1} == '"' ]]; then w+='"'; ((i++))
            else quoted=0; fi
        elif [[ $c == '"' ]]; then quoted=1; started=1
        elif [[ $c == [[:space:]] ]]; then
            ((started)) && words+=("$w")
            w="" started=0
        else w+="$c"; started=1; fi
    done
    ((started)) && words+=("$w")
    return 0
}

# Quotes a word for lftp.
lq() { local v="${1//\\/\\\\}"; printf '"%s"' "${v//\"/\\\"}"; }

commands="set cmd:fail-exit yes; set net:max-retries 2; set net:reconnect-interval-base 1"
while IFS= read -r line || [[ -n $line ]]; do
    line="${line#$'\xEF\xBB\xBF'}"
    split_words "${line%$'\r'}"
    ((${#words[@]})) || continue
    case "${words[0],,}" in
        option) ;;
        open) commands+=$'\n'"open $(lq "${words[1]:-}")" ;;
        ls) commands+=$'\n'"ls" ;;
        pwd) commands+=$'\n'"quote PWD" ;;
        synchronize)
            if [[ ${words[1]:-} != local || ${#words[@]} -ne 4 ]]; then
                echo "Unsupported synchronize: $line"; exit 1
            fi
            commands+=$'\n'"mirror --no-perms --verbose $(lq "${words[3]}") $(lq "${words[2]}")" ;;
        exit) break ;;
        *) echo "Unknown command '${words[0]}'"; exit 1 ;;
    esac
done < <(perl -pe 's/%([A-Za-z_]\w*)%/exists $ENV{$1} ? $ENV{$1} : $&/ge' "$script")
# lftp runs from a copy named WinSCP, as the real client's process is named, so that
# KillWinScpProcesses finds it (Mono names a process after its executable file).
bin="${TMPDIR:-/tmp}/winscp-stand-in"
if [[ ! -x $bin/WinSCP ]]; then
    mkdir -p "$bin" && cp "$(command -v lftp)" "$bin/WinSCP.$$" && mv -f "$bin/WinSCP.$$" "$bin/WinSCP"
fi
exec "$bin/WinSCP" -c "$commands"
