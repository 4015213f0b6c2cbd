#!/usr/bin/env bash
# Starts the service on 127.0.0.1:$PORT (8080 unless set): the SQL Server stand-in, the web host
# (fastcgi-mono-server4, in IIS's place) and nginx in front of it. Ctrl-C stops all three.
set -eu
cd "$(dirname "$0")"
root=$PWD
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9080}
SQL_PORT=14330 # the port in the connection string of src/App.Config

if [ ! -f src/bin/dalsaNix.dll ] || [ ! -f stubs/SqlServer/bin/SqlServer.exe ] ||
  [ -n "$(find src stubs \( -name bin -o -name obj \) -prune -o -name '*.vb*' \( -newer src/bin/dalsaNix.dll -o -newer stubs/SqlServer/bin/SqlServer.exe \) -print -quit)" ]; then
  dotnet build src/dalsaNix.vbproj
  dotnet build stubs/SqlServer/SqlServer.vbproj
fi

# The bank's key pair, made here; its certificate goes into the web root under the name that the
# config row Bank_Signed_Xml_Pbl_Cer_Name_Host gives.
mkdir -p run/data run/nginx
if [ ! -f run/bank.key ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -subj /CN=bank -days 3650 -keyout run/bank.key -out run/bank.pem 2>/dev/null
fi
cert=$(awk -F'\t' '$1 == "Bank_Signed_Xml_Pbl_Cer_Name_Host" { print $2 }' stubs/SqlServer/config.tsv)
openssl x509 -in run/bank.pem -outform der -out "src/$cert"

cat > run/nginx.conf <<CONF
error_log stderr;
events {}
http {
  access_log off;
  client_body_buffer_size 1m;
  server {
    listen 127.0.0.1:$PORT;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
mono stubs/SqlServer/bin/SqlServer.exe "$SQL_PORT" run/data stubs/SqlServer/config.tsv & pids+=($!)
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:"$FCGI_PORT" & pids+=($!)
nginx -p "$root/run/nginx/" -c "$root/run/nginx.conf" -g 'daemon off; pid nginx.pid;' & pids+=($!)

for _ in $(seq 120); do
  if curl -sf -o /dev/null "http://127.0.0.1:$PORT/etc/PlazaName/10"; then
    echo "dalsaNix listens on http://127.0.0.1:$PORT/etc/ (Ctrl-C stops it)"
    wait
  fi
  sleep 1
done
echo "dalsaNix did not answer on port $PORT" >&2
exit 1
