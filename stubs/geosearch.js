// Stand-in for the svcGeoSearch SOAP web service: answers GetLatLong(address) on
// localhost:8080/GeocodingService/svcGeoSearch.asmx. The ZIP at the end of the address gives the
// coordinates (npm zipcodes); an unknown ZIP falls back to the city and state before it; an
// unknown place gives an empty result; an address that ends without a ZIP gets a message saying so.
const http = require('http');
const zipcodes = require('zipcodes');

const unescape = (s) => s.replace(/&lt;/g, '<').replace(/&gt;/g, '>').replace(/&quot;/g, '"')
  .replace(/&apos;/g, "'").replace(/&amp;/g, '&');
const escape = (s) => s.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');

function getLatLong(address) {
  const parts = address.split(',');
  const match = /^\s*(.*?)\s*(\d{5})(-\d{4})?\s*$/.exec(parts.pop());
  if (!match) return 'No ZIP code in address';
  const city = (parts.pop() || '').trim();
  const place = zipcodes.lookup(match[2]) || zipcodes.lookupByName(city, match[1])[0];
  return place ? `<Point><coordinates>${place.latitude},${place.longitude}` : '';
}

function answer(response, status, body) {
  response.writeHead(status, { 'Content-Type': 'text/xml; charset=utf-8' });
  response.end('<?xml version="1.0" encoding="utf-8"?><soap:Envelope ' +
    `xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>${body}</soap:Body></soap:Envelope>`);
}

function serve(request, response) {
  let body = '';
  request.on('data', (chunk) => { body += chunk; });
  request.on('end', () => {
    const call = /<(\w+:)?GetLatLong\b[^>]*>\s*(?:<(\w+:)?address\s*\/>|<(\w+:)?address[^>]*>([\s\S]*?)<\/)?/.exec(body);
    if (request.url !== '/GeocodingService/svcGeoSearch.asmx' || !call) {
      return answer(response, 500, '<soap:Fault><faultcode>soap:Client</faultcode>' +
        '<faultstring>Only GetLatLong is served here.</faultstring></soap:Fault>');
    }
    const result = escape(getLatLong(unescape(call[4] || '')));
    answer(response, 200, '<GetLatLongResponse xmlns="http://svcGeoSearch/">' +
      `<GetLatLongResult>${result}</GetLatLongResult></GetLatLongResponse>`);
  });
}

for (const host of ['127.0.0.1', '::1']) http.createServer(serve).listen(8080, host);
console.log('svcGeoSearch stand-in listening on localhost:8080');
