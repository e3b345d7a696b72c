// Stand-in for the Labelary render service, for runs and tests on this machine only.
// Answers POST /v1/printers/{N}dpmm/labels/{W}x{H}/{index}/ with label `index` of the posted ZPL
// (the raw request body) rendered as image/png by zpl-renderer-js. The program reaches it through
// http_proxy, so the request line may hold the whole address; only its path is read.
// Usage: node labelary.js [port]   (listens on 127.0.0.1, port 8089 by default)
const http = require("http");
const { ready } = require("zpl-renderer-js");

const port = Number(process.argv[2] || 8089);
const route = /^\/v1\/printers\/(\d+)dpmm\/labels\/([\d.]+)x([\d.]+)\/(\d+)\/?$/;

function reply(res, status, type, body) {
  res.writeHead(status, { "Content-Type": type });
  res.end(body);
}

const server = http.createServer((req, res) => {
  const match = route.exec(new URL(req.url, "http://127.0.0.1").pathname);
  if (req.method !== "POST" || !match) return reply(res, 404, "text/plain", "Not found");
  const chunks = [];
  req.on("data", (chunk) => chunks.push(chunk));
  req.on("end", async () => {
    const [dpmm, widthIn, heightIn, index] = match.slice(1).map(Number);
    try {
      const { api } = await ready;
      // Label size in dots as the printer counts them: 8 dpmm is 203 dpi, so 4x6 in is 812x1218.
      const dpi = Math.round(dpmm * 25.4);
      const pngs = await api.zplToBase64MultipleAsync(Buffer.concat(chunks).toString("utf8"),
        Math.round(widthIn * dpi) / dpmm, Math.round(heightIn * dpi) / dpmm, dpmm);
      if (index >= pngs.length) return reply(res, 404, "text/plain", "ERROR: Label index out of bounds");
      reply(res, 200, "image/png", Buffer.from(pngs[index], "base64"));
    } catch (err) {
      reply(res, 400, "text/plain", "ERROR: " + (err && err.message ? err.message : err));
    }
  });
});

server.listen(port, "127.0.0.1", () => console.log(`labelary stand-in on http://127.0.0.1:${port}`));
