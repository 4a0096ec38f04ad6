# Sourced by the stand-ins in tools/. Mono's Process.Start splits the argument string like a
# shell, so inside double quotes a backslash before "$" is taken as an escape and lost: the
# program's "folder\$$0000$$.srt" arrives as "folder$$0000$$.srt". monopath puts the separator back
# for such a temporary name when the folder is there.
monopath() {
    local p=$1
    if [[ "$p" =~ ^(.*[^/])(\$\$[A-Za-z0-9]+\$\$\..*)$ ]] && [ -d "${BASH_REMATCH[1]}" ]; then
        p="${BASH_REMATCH[1]}/${BASH_REMATCH[2]}"
    fi
    printf '%s' "$p"
}
