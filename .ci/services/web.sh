#!/usr/bin/env bash
# The web application (nginx 127.0.0.1:8090 + fastcgi-mono-server4 127.0.0.1:9090) for tests/Web.Tests.
#   web.sh start | stop    (wraps web/start.sh; runtime folder web/run)
cd "$(dirname "$0")/../.."
case "${1:-}" in
  start) exec bash web/start.sh ;;
  stop) exec bash web/start.sh stop ;;
  *) echo "usage: $0 start|stop"; exit 2 ;;
esac
