// Stand-in for the translation service that the editor calls (TranslateUrl in CodemastersLngEdit.exe.config).
// zh-CN|zh-TW and zh-TW|zh-CN are converted with opencc-js; no machine translation can be had here,
// so any other language pair gives the text back unchanged.
'use strict';
const http = require('http');
const OpenCC = require('opencc-js');

const converters = {
  'zh-CN|zh-TW': OpenCC.Converter({ from: 'cn', to: 'tw' }),
  'zh-TW|zh-CN': OpenCC.Converter({ from: 'tw', to: 'cn' }),
};

http.createServer((req, res) => {
  const url = new URL(req.url, 'http://127.0.0.1');
  if (req.method !== 'GET' || url.pathname !== '/ajax/services/language/translate') {
    res.writeHead(404);
    res.end();
    return;
  }
  const q = url.searchParams.get('q') || '';
  const convert = converters[url.searchParams.get('langpair')];
  const text = convert ? convert(q) : q;
  // The editor drops the first 36 and the last 51 characters of this body.
  const body = '{"responseData": {"translatedText":"' + JSON.stringify(text).slice(1, -1) +
    '"}, "responseDetails": null, "responseStatus": 200}';
  res.writeHead(200, { 'Content-Type': 'application/json; charset=utf-8' });
  res.end(body);
}).listen(Number(process.env.PORT) || 8080, '127.0.0.1');
