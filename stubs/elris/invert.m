% Stand-in for invert.m of the elris inversion package, which can't be had here. It is not an
% inversion: it reads <name>.aprj and writes <name>.invj with a block model whose resistivities are
% the inverse-distance means (1/d^2) of the four apparent resistivities nearest to each block.
% Run as: octave-cli -p <elris> <elris>/invert.m <elris> <output folder> <name>.aprj
1;
args = argv();
odir = args{end - 1};
aprj = args{end};
d = jsondecode(fileread(fullfile(odir, aprj)));
px = [d.Ra01.X];
py = [d.Ra01.Y];
rho = [d.Ra01.Value];
nEl = d.head03_2 + 3;
[xc, zc] = meshgrid(0.5:1:nEl - 1.5, 0.25:0.5:d.head03_1 / 2 - 0.25);
M = zeros(numel(xc), 5);
for b = 1:numel(xc)
  dist = max(hypot(px - xc(b), py - zc(b)), 1e-6);
  [~, k] = sort(dist);
  k = k(1:min(4, numel(k)));
  w = 1 ./ dist(k) .^ 2;
  es = d.elspacing;
  M(b, :) = [xc(b) * es, es, zc(b) * es, es / 2, sum(w .* rho(k)) / sum(w)];
end
[~, name] = fileparts(aprj);
fid = fopen(fullfile(odir, [name '.invj']), 'w');
% A cell of rows keeps a one-row model a list of rows.
fputs(fid, jsonencode(struct('InvModel', {num2cell(M, 2)})));
fclose(fid);
