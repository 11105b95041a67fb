#!/bin/sh
# Test data: the login step that inetutils' telnetd runs in place of /bin/login in the telnet
# tests. It asks for a user and a password, then hands over to a shell without echo or prompt.
printf 'login: '
read user
stty -echo
printf 'Password: '
read password
printf '\r\nLogged in with user rights.\r\n'
PS1= exec /bin/sh
