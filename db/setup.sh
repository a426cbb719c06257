#!/usr/bin/env bash
# Starts the local PostgreSQL cluster and (re)creates the sample database the shipped configuration and the tests use:
# database insight, role insight (password insight), on 127.0.0.1:5432.
set -euo pipefail
cd "$(dirname "$0")"
read -r ver name _ < <(pg_lsclusters -h | head -n 1) || true
if [ -z "${ver:-}" ]; then
  ver=$(ls /usr/lib/postgresql | sort -n | tail -n 1); name=main
  pg_createcluster "$ver" "$name"
fi
pg_ctlcluster "$ver" "$name" start 2>/dev/null || true
for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
DROP DATABASE IF EXISTS insight WITH (FORCE);
DO $$ BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'insight') THEN CREATE ROLE insight LOGIN PASSWORD 'insight'; END IF;
END $$;
CREATE DATABASE insight OWNER insight;
SQL
PGPASSWORD=insight psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U insight -d insight -f sample.sql
PGPASSWORD=insight psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U insight -d insight -f dream.sql
