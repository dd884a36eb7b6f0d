#!/usr/bin/env bash
# Installs what OCRJpg and its tests need, starts PostgreSQL 15 and creates the database. Run as root; safe to run again.
set -euo pipefail
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y mono-devel libgdiplus tesseract-ocr tesseract-ocr-eng postgresql-15
pg_isready -q || pg_ctlcluster 15 main start
until pg_isready -q; do sleep 1; done
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='ocrjpg'\"" | grep -q 1 ||
  su postgres -c "psql -c \"CREATE ROLE ocrjpg LOGIN PASSWORD 'ocrjpg'\""
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='ocrjpg'\"" | grep -q 1 ||
  su postgres -c "createdb -O ocrjpg ocrjpg"
PGOPTIONS="-c client_min_messages=warning" PGPASSWORD=ocrjpg psql -h localhost -U ocrjpg -d ocrjpg -q -v ON_ERROR_STOP=1 -f src/schema.sql
