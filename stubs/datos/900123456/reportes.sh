#!/bin/sh
echo "reportes $*" > reportes.log
